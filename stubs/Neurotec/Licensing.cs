// Stand-in for Neurotec.Licensing: the licence server. There is no licence server here and none is
// to be had, so every request is refused and no component is ever activated.
using System;
using System.IO;

namespace Neurotec.Licensing
{
    public static class NLicense
    {
        public static bool ObtainComponents(string address, string port, string components)
        {
            throw new IOException(string.Format("The licence server {0}:{1} refused the components {2}.", address, port, components));
        }

        public static bool IsComponentActivated(string component) { return false; }
    }
}

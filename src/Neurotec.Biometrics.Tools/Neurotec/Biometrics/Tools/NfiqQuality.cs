using System;

namespace Neurotec.Biometrics.Tools
{
	[Serializable]
	public enum NfiqQuality
	{
		/// <summary>
		/// Values follow the NFIQ scale, where lower is better: 1 is Excellent and 5 is Poor.
		/// </summary>
		Poor = 5,
		Fair = 4,
		Good = 3,
		VeryGood = 2,
		Excellent = 1,
	}
}

// Stand-in for the Neurotec biometric client (Neurotec.Biometrics, .Client, .IO, .Collections).
// Subjects, fingers, faces and irises hold their images; a task that needs a licensed component
// (template creation, segmentation, quality assessment) fails with NotActivated, as the SDK does
// when its licence is not activated, which here it never is (see Licensing.cs).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Neurotec.Collections;
using Neurotec.Images;
using Neurotec.IO;
using Neurotec.Licensing;

namespace Neurotec.Collections
{
    public class NCollection<T> : List<T> { }
}

namespace Neurotec.IO
{
    public class NMemoryStream : MemoryStream
    {
        public NMemoryStream() { }
        public NMemoryStream(byte[] buffer) : base(buffer) { }
    }

    public class NBuffer
    {
        private readonly byte[] data;
        public NBuffer(byte[] data) { this.data = data; }
        public byte[] ToArray() { return (byte[])data.Clone(); }
    }
}

namespace Neurotec.Biometrics
{
    public enum NFPosition
    {
        Unknown, RightThumb, RightIndexFinger, RightMiddleFinger, RightRingFinger, RightLittleFinger,
        LeftThumb, LeftIndexFinger, LeftMiddleFinger, LeftRingFinger, LeftLittleFinger,
        PlainRightFourFingers, PlainLeftFourFingers, PlainThumbs,
    }

    public enum NFPatternClass { Unknown = 0, PlainArch = 1, TentedArch = 2, LeftSlantLoop = 3, RightSlantLoop = 4, Whorl = 5 }

    [Flags]
    public enum NBiometricOperations { None = 0, CreateTemplate = 1, Segment = 2, AssessQuality = 4 }

    public enum NBiometricStatus { None, Ok, NotActivated, BadObject }

    public class NFinger
    {
        public NImage Image { get; set; }
        public NFPosition Position { get; set; }
    }

    public class NFace { public NImage Image { get; set; } }
    public class NIris { public NImage Image { get; set; } }
    public class NTemplate { }

    public class NSubject
    {
        internal byte[] Template { get; set; }
        public NCollection<NFinger> Fingers { get; } = new NCollection<NFinger>();
        public NCollection<NIris> Irises { get; } = new NCollection<NIris>();
        public NCollection<NFace> Faces { get; } = new NCollection<NFace>();

        public NBuffer GetTemplateBuffer()
        {
            if (Template == null) throw new InvalidOperationException("The subject has no template.");
            return new NBuffer(Template);
        }
    }

    public class NBiometricTask
    {
        internal NBiometricTask(NBiometricOperations operations, NSubject subject) { Operations = operations; Subject = subject; }
        public NBiometricOperations Operations { get; }
        public NSubject Subject { get; }
        public NBiometricStatus Status { get; internal set; }
    }
}

namespace Neurotec.Biometrics.Client
{
    public class NClusterConnections
    {
        public List<string> Servers { get; } = new List<string>();
        public void AddToCluster(string host, int port, int adminPort) { Servers.Add(host + ":" + port); }
    }

    public class NBiometricClient
    {
        public NClusterConnections RemoteConnections { get; } = new NClusterConnections();
        /// <summary>
        /// The stub only stores these matching, thread, finger and face settings and never reads
        /// them, whereas the SDK client applies them when it performs a task.
        /// </summary>
        public int MatchingThreshold { get; set; }
        public bool MatchingFirstResultOnly { get; set; }
        public int MatchingMaximalResultCount { get; set; }
        public bool MatchingWithDetails { get; set; }
        public int MaximalThreadCount { get; set; }
        public bool FingersDeterminePatternClass { get; set; }
        public bool FingersCalculateNfiq { get; set; }
        public float FacesMaximalYaw { get; set; }
        public float FacesMaximalRoll { get; set; }
        public byte FacesQualityThreshold { get; set; }
        public byte FingersQualityThreshold { get; set; }

        /// <summary>
        /// Initialize does nothing in this stub, unlike the SDK client, which prepares its engine
        /// here; calling it or not changes nothing.
        /// </summary>
        public void Initialize() { }

        public NBiometricTask CreateTask(NBiometricOperations operations, NSubject subject) { return new NBiometricTask(operations, subject); }

        // The components each operation needs for the subject's samples.
        private static IEnumerable<string> Components(NBiometricTask task)
        {
            NSubject s = task.Subject;
            if (task.Operations.HasFlag(NBiometricOperations.CreateTemplate))
            {
                if (s.Fingers.Count > 0) yield return "Biometrics.FingerExtraction";
                if (s.Faces.Count > 0) yield return "Biometrics.FaceExtraction";
                if (s.Irises.Count > 0) yield return "Biometrics.IrisExtraction";
            }
            if (task.Operations.HasFlag(NBiometricOperations.Segment)) yield return "Biometrics.FingerSegmentation";
            if (task.Operations.HasFlag(NBiometricOperations.AssessQuality) && s.Fingers.Count > 0) yield return "Biometrics.FingerQualityAssessmentBase";
        }

        public void PerformTask(NBiometricTask task)
        {
            // An empty subject gives BadObject, and a missing licence for any needed component
            // gives NotActivated. Once every component is activated, this stub throws
            // NotSupportedException where the SDK would run the task and set its status.
            if (task.Subject.Fingers.Concat<object>(task.Subject.Faces).Concat(task.Subject.Irises).Count() == 0)
                task.Status = NBiometricStatus.BadObject;
            else if (Components(task).Any(c => !NLicense.IsComponentActivated(c)))
                task.Status = NBiometricStatus.NotActivated;
            else
                throw new NotSupportedException("Licensed operations are not part of this stand-in.");
        }
    }
}

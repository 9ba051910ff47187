using System;
using System.Runtime.InteropServices;
using Neurotec;
using Neurotec.Images;

namespace Neurotec.Biometrics.Tools
{
	public sealed class NFClassifier : NObject
	{
		#region Native methods

		[DllImport(NBiometricTools.DllName, EntryPoint = "NFClassifierTypeOf")]
		private static extern int NFClassifierTypeOf(out IntPtr hValue);

		[DllImport(NBiometricTools.DllName, EntryPoint = "NfcCreate")]
		private static extern int NfcCreate(out HNObject hClassifier);

		[DllImport(NBiometricTools.DllName, EntryPoint = "NfcClassify")]
		private static extern int NfcClassify(HNObject hClassifier, HNObject hImage, out NFPatternClass pPatternClass, out double pConfidence);

		#endregion

		#region Static constructor

		/// <summary>
		/// Registers a factory with NObject so that native handles of this type are wrapped as
		/// NFClassifier instances.
		/// </summary>
		static NFClassifier()
		{
			NObject.RegisterType(new NObject.GetObjectPlain(NFClassifierTypeOf), new NObject.FromHandlePlain(handle => new NFClassifier(handle)), new Type[0]);
		}

		#endregion

		#region Private static methods

		/// <summary>
		/// The public constructor calls this through this(...), so the native classifier exists
		/// before the base constructor receives its handle.
		/// </summary>
		private static HNObject Create()
		{
			HNObject handle;
			NResult.Check(NfcCreate(out handle));
			return handle;
		}

		#endregion

		#region Constructors

		private NFClassifier(HNObject handle)
			: base(handle)
		{
		}

		public NFClassifier()
			: this(Create())
		{
		}

		#endregion

		#region Public properties

		public static NType NativeType
		{
			get
			{
				return NObject.GetObject<NType>(NFClassifierTypeOf, false);
			}
		}

		#endregion

		#region Public methods

		/// <summary>
		/// Returns the pattern class and writes the native confidence value to confidence. A null
		/// image throws before any native call.
		/// </summary>
		public NFPatternClass Classify(NGrayscaleImage image, out double confidence)
		{
			if (image == null) throw new ArgumentNullException("image");
			NFPatternClass patternClass;
			NResult.Check(NfcClassify(SafeHandle, image.SafeHandle, out patternClass, out confidence));
			return patternClass;
		}

		/// <summary>
		/// Same as the overload above, but the confidence value is discarded.
		/// </summary>
		public NFPatternClass Classify(NGrayscaleImage image)
		{
			double confidence;
			return Classify(image, out confidence);
		}

		#endregion
	}
}

using System;
using System.Runtime.InteropServices;
using Neurotec;
using Neurotec.Images;

namespace Neurotec.Biometrics.Tools
{
	public static class Nfiq
	{
		#region Native methods

		[DllImport(NBiometricTools.DllName, EntryPoint = "NfiqTypeOf")]
		private static extern int NfiqTypeOf(out IntPtr hValue);

		[DllImport(NBiometricTools.DllName, EntryPoint = "NfiqCompute")]
		private static extern int NfiqCompute(HNObject hImage, out NfiqQuality quality);

		#endregion

		#region Public properties

		public static NType NativeType
		{
			get
			{
				return NObject.GetObject<NType>(NfiqTypeOf, false);
			}
		}

		#endregion

		#region Public methods

		/// <summary>
		/// Grades the image on the five-level scale. A null image throws before any native call.
		/// The native result code goes to NResult.Check.
		/// </summary>
		public static NfiqQuality Compute(NGrayscaleImage image)
		{
			if (image == null) throw new ArgumentNullException("image");
			NfiqQuality quality;
			NResult.Check(NfiqCompute(image.SafeHandle, out quality));
			return quality;
		}

		#endregion
	}
}

using System;
using System.Reflection;
using System.Runtime.InteropServices;
using Neurotec.Images;

[assembly:AssemblyVersion("4.1.0.0")]

namespace Neurotec.Biometrics.Tools
{
	public static class NBiometricTools
	{
		#region Public constants

		/// <summary>
		/// Every DllImport in these classes names this constant, so changing it changes the native
		/// library they all load.
		/// </summary>
		public const string DllName = "NBiometricTools";

		#endregion

		#region Public properties

		/// <summary>
		/// The false argument is passed to NObject.GetObject, the same call shape used for each
		/// NativeType property.
		/// </summary>
		public static NModule NativeModule
		{
			get
			{
				return NObject.GetObject<NModule>(NBiometricToolsModuleOf, false);
			}
		}

		#endregion

		#region Public methods

		[System.Obsolete("Use NBiometricTools.NativeModule instead.")]
		public static Neurotec.NLibraryInfo GetInfo()
		{
			return NLibraryInfo.Retrieve(new NLibraryGetInfo(NBiometricToolsGetInfo));
		}

		#endregion

		#region Native methods

		[DllImport(DllName, EntryPoint = "NBiometricToolsModuleOf")]
		private static extern int NBiometricToolsModuleOf(out IntPtr hValue);

		[DllImport(DllName, EntryPoint = "NBiometricToolsGetInfo", CharSet = CharSet.Auto)]
		private static extern int NBiometricToolsGetInfo(IntPtr pValue);

		#endregion
	}
}

static class NAssemblyInfo
{
#region Public constants

	public const string TitleBase = "Briradex Biometric Tools";
	public const string Variant = null;
	public const string VersionBuildRevision = "0.0";
	public const string CopyrightYears = "2007-2012";

#endregion
}

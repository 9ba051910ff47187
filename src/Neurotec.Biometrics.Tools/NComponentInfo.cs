static class NComponentInfo
{
#region Public constants

	public const string Company = "Briradex";
	public const string Name = "Briradex Biometric Tools";
	/// <summary>
	/// Holds major and minor only, matching the 4.1 in AssemblyVersion.
	/// </summary>
	public const string Version = "4.1";

#endregion
}

static class NVersionInfo
{
	public const string Company = "Briradex";
	/// <summary>
	/// Begins with the same 4.1 as NComponentInfo.Version.
	/// </summary>
	public const string DotNetVersion = "4.1.NET";
}

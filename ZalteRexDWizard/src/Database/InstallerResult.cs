namespace ZalteRex.DWizard.Database
{
	/// <summary>
	/// Result of any database install operation
	/// </summary>
	public enum InstallerResult
	{
		/// <summary>
		/// Success is 0, so default(InstallerResult) reads as Success.
		/// </summary>
		Success,
		Failure
	}
}

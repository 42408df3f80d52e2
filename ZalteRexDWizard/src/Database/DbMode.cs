namespace ZalteRex.DWizard.Database
{
	/// <summary>
	/// What do you want to do with your database
	/// </summary>
	public enum DBMode
	{
		/// <summary>
		/// Each mode maps to IDbInstaller work: PerformDemo, PerformClean or the upgrade steps.
		/// </summary>
		Demo,
		Clean,
		Upgrade
	}
}

namespace ZalteRex.DWizard
{
	/// <summary>
	/// Installation process has finished.
	/// </summary>
	public delegate void InstallFinishedEventHandler(object sender, InstallFinishedEventArgs e);
}

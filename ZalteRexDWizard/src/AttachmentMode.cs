namespace ZalteRex.DWizard
{
	/// <summary>
	/// How to attach the running website to zalterex
	/// </summary>
	enum AttachmentMode
	{
		/// <summary>
		/// Skip zalterex install
		/// </summary>
		Disabled,
		/// <summary>
		/// Attach thru ZalteRex database installer
		/// </summary>
		Database,
		/// <summary>
		/// Attach thru ZalteRex folder installer
		/// </summary>
		Folder
	}
}

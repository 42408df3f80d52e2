namespace RenmeVio.ZalteRex.Service.Enums
{
	/// <summary>
	/// Where the web application keeps attachments; the name is written to the configuration.
	/// </summary>
	public enum AttachmentSaveModeID
	{
		Database,
		File,
		HashedFile,
		NewTargetFolder,
		Disabled
	}
}

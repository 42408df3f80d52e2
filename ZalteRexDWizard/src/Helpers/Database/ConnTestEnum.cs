namespace ZalteRex.DWizard.Helpers.Database
{
	/// <summary>
	/// Possible outcome of connection test
	/// </summary>
	public enum ConnTestEnum
	{
		/// <summary>
		/// Connection succeeded
		/// </summary>
		Success,
		/// <summary>
		/// Connection failed by any reason
		/// </summary>
		GenericFail,
		/// <summary>
		/// Specified database already exists
		/// </summary>
		DBExists,
		/// <summary>
		/// Specified database not found on the server
		/// </summary>
		DBNotFound,
		/// <summary>
		/// The database server version is not supported
		/// </summary>
		ServerVersionWrong,
        /// <summary>
        /// The DB compatibility level is lower than 90
        /// </summary>
        DBCompatibilityLevelWrong
	}
}

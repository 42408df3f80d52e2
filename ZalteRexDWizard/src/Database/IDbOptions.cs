using System.Data.SqlClient;

namespace ZalteRex.DWizard.Database
{
	/// <summary>
	/// Implement to provide specific options for install or upgrade process
	/// </summary>
	public interface IDbOptions
	{
		/// <summary>
		/// The returned string is meant for SqlClient connections.
		/// </summary>
		string BuildConnectionString();
	}
}

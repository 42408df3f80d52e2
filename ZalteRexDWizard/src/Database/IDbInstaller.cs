using System;
using System.Data.SqlClient;

using ZalteRex.DWizard.Helpers.Database;

namespace ZalteRex.DWizard.Database
{
	/// <summary>
	/// Implement this interface to provide an installer compatible with ZalteRex format
	/// </summary>
	public interface IDbInstaller
	{
		IDbOptions Options{get; set;}
		string Name{get;}
		Exception LastException{get;}

		InstallerResult PerformClean();
		InstallerResult PerformDemo();

		VersionEnum GetVersion();
		VersionEnum CheckUpgradeStep(VersionEnum fromVersion);
        /// <summary>
        /// Each call starts from the given version and returns a VersionEnum, so upgrade steps can
        /// be chained one after another.
        /// </summary>
        VersionEnum PerformUpgradeStep(VersionEnum fromVersion);
		void UpdateOptions();
        void FixForeignKeyIndexes();

		void RefreshDemoData(SqlServerOptions options);
	}
}

using System;
using System.Data;
using Solvetix.Core.Data;
using Solvetix.Core.Mapping;
using ZalteRex.DWizard.Helpers.Database;

namespace ZalteRex.DWizard.Database
{
	/// <summary>
	/// The members the installer's newer steps call on SqlServerInstaller.
	/// </summary>
	public partial class SqlServerInstaller
	{
		/// <summary>
		/// Adds an index IX_table_column for every foreign-key column; one that exists already is
		/// left as it is (the statement's error is ignored).
		/// </summary>
		public void FixForeignKeyIndexes()
		{
			DataTable keys = SqlHelper.ExecuteDataTable((SqlServerOptions)Options,
				@"SELECT k.TABLE_NAME, k.COLUMN_NAME FROM INFORMATION_SCHEMA.KEY_COLUMN_USAGE k
				  INNER JOIN INFORMATION_SCHEMA.REFERENTIAL_CONSTRAINTS r ON r.CONSTRAINT_NAME = k.CONSTRAINT_NAME");
			foreach (DataRow row in keys.Rows)
			{
				string table = row[0].ToString().Replace("]", "]]"), column = row[1].ToString().Replace("]", "]]");
				SqlHelper.ExecuteBatch((SqlServerOptions)Options, string.Format("CREATE INDEX [IX_{0}_{1}] ON [{0}] ([{1}])", table, column), true);
			}
		}

		/// <summary>
		/// Moves every time entry to today, keeping its time of day, so demo
		/// data looks current.
		/// </summary>
		public void RefreshDemoData(SqlServerOptions options)
		{
			Options = options;
			initSolvetix();
			MapperBase m = MapperRegistry.GetMapper("ZalteRex.BusinessLogic.Entities.TimeEntry");
			DataTable teData = m.RequestFullList();
			foreach( DataRow dr in teData.Rows)
			{
				dr.BeginEdit();
				DateTime dt = (DateTime)dr["EntryDate"];
				TimeSpan ts = DateTime.Today - dt;
				dt = dt.AddDays(ts.Days);
				dr["EntryDate"] = dt;
				dr.EndEdit();
			}
			m.UpdateList(teData.GetChanges());
		}

		/// <summary>
		/// Writes the wizard's settings into the database: mail settings, the administrator's
		/// e-mail and the password hash key.
		/// </summary>
		public void UpdateOptions()
		{
			UpdateNotifSettings();
			if (!string.IsNullOrEmpty(Selection.AdminEmail))
				SqlHelper.UpdateAdminEmail((SqlServerOptions)Options, Selection.AdminEmail);
			if (!string.IsNullOrEmpty(Selection.PasswordHashKey))
			{
				IDataProvider provider = Solvetix.Core.Configuration.Provider;
				provider.ExecuteNonQuery(provider.GetGenericCommand("UPDATE TT_Options SET PasswordHashKey = ?", new object[] { Selection.PasswordHashKey }));
			}
		}
	}
}

using System;
using System.Data;
using System.Data.SqlClient;
using System.Web.Security;
using ZalteRex.DWizard.Helpers.Database;

namespace ZalteRex.DWizard.Database
{
	/// <summary>
	/// The members the installer's newer steps call on SqlServerInstaller.
	/// </summary>
	public partial class SqlServerInstaller
	{
		/// <summary>
		/// Password as the database stores it: SHA-1 of the text, upper-case hex (the form of the
		/// administrator's row in CreateDB.sql).
		/// </summary>
		public static string Encrypt(string password)
		{
			return FormsAuthentication.HashPasswordForStoringInConfigFile(password ?? string.Empty, "SHA1");
		}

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
		/// Moves every time entry to today, keeping its time of day, so demo data looks current.
		/// </summary>
		public void RefreshDemoData(SqlServerOptions options)
		{
			DataTable entries = SqlHelper.ExecuteDataTable(options, "SELECT EntryLogID, EntryDate FROM TT_EntryLog");
			foreach (DataRow dr in entries.Rows)
			{
				DateTime dt = (DateTime)dr["EntryDate"];
				TimeSpan ts = DateTime.Today - dt;
				ExecuteNonQuery("UPDATE TT_EntryLog SET EntryDate = ? WHERE EntryLogID = ?", new object[] { dt.AddDays(ts.Days), dr["EntryLogID"] });
			}
		}

		/// <summary>
		/// Writes the wizard's settings into the database: mail settings, the administrator's
		/// e-mail and the password hash key.
		/// </summary>
		public void UpdateOptions()
		{
			SqlServerOptions opt = (SqlServerOptions)Options;
			UpdateNotifSettings();
			if (!string.IsNullOrEmpty(Selection.AdminEmail))
				SqlHelper.UpdateAdminEmail(opt, Selection.AdminEmail);
			if (!string.IsNullOrEmpty(Selection.PasswordHashKey))
				ExecuteNonQuery("UPDATE TT_Options SET PasswordHashKey = ?", new object[] { Selection.PasswordHashKey });
		}

		/// <summary>
		/// Runs a statement whose values are '?' placeholders, bound in order.
		/// </summary>
		private void ExecuteNonQuery(string sql, object[] values)
		{
			string[] parts = sql.Split('?');
			using (SqlCommand command = new SqlCommand())
			using (SqlConnection conn = SqlHelper.Connect((SqlServerOptions)Options))
			{
				command.CommandText = parts[0];
				for (int i = 1; i < parts.Length; i++)
				{
					command.CommandText += "@p" + i + parts[i];
					command.Parameters.AddWithValue("@p" + i, values[i - 1] ?? DBNull.Value);
				}
				command.Connection = conn;
				command.ExecuteNonQuery();
			}
		}
	}
}

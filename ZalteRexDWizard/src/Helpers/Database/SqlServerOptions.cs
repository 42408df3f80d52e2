/*
 * Holds the server, database and SQL login the installer connects with, starting from the local
 * server, the ZalteRex database and the sa user, and turns them into connection strings for
 * SqlHelper. A non-empty ConnectionString takes precedence: setting it parses the string and
 * copies its parts into the fields, and BuildConnectionString returns it unchanged.
 * SqlHelper.TestConnection fills SQLServerVersion and DatabaseCompatibilityLevelString, and the
 * two Validate methods turn that text into a ConnTestEnum.
 */
using System;
using System.Data.SqlClient;
using ZalteRex.DWizard.Database;

namespace ZalteRex.DWizard.Helpers.Database
{
	[Serializable]
	public class SqlServerOptions : IDbOptions
	{
		
		string sqlVersionCommand = "SELECT  SERVERPROPERTY('productversion') ";
		string sqlServerVersion = String.Empty;

		public string SqlVersionCommand
		{
			get
			{
				return sqlVersionCommand;
			}
		}

		public string DatabaseCompatibilityLevelString
		{
			get;
			set;
		}

		public string SQLServerVersion
		{
			get
			{
				return sqlServerVersion;
			}
			set
			{
				sqlServerVersion = value;
			}
		}

		string _Instance = @"(local)";
		public string Instance
		{
			get
			{
				return _Instance;
			}
			set
			{
				_Instance = value;
			}
		}

		string _Database = @"ZalteRex";
		public string Database
		{
			get
			{
				return _Database;
			}
			set
			{
				_Database = value;
			}
		}

		string _UserName = @"sa";
		public string UserName
		{
			get
			{
				return _UserName;
			}
			set
			{
				_UserName = value;
			}
		}

		string _Password = String.Empty;
		public string Password
		{
			get
			{
				return _Password;
			}
			set
			{
				_Password = value;
			}
		}
		
		string _ConnectionString = String.Empty;
		public string ConnectionString
		{
			get
			{
				return _ConnectionString;
			}
			set
			{
				// Null or empty is stored without touching the fields, so BuildConnectionString
				// falls back to formatting them.
				if (!String.IsNullOrEmpty(value))
				{
					// ParseConnectionString returns null on bad input, which is rejected before
					// anything is stored.
					SqlServerOptions opt = ParseConnectionString(value);
					if (opt == null)
					{
						throw new ArgumentException("The connection string could not be parsed.", "value");
					}
					Instance = opt.Instance;
					Database = opt.Database;
					UserName = opt.UserName;
					Password = opt.Password;
				}
				_ConnectionString = value;
			}
		}

		bool _UseExistingDatabase;
		public bool UseExistingDatabase
		{
			get
			{
				return _UseExistingDatabase;
			}
			set
			{
				_UseExistingDatabase = value;
			}
		}

		/// <summary>
		/// True when the connection uses integrated Windows authentication.
		/// </summary>
		public bool TrustedConnection
		{
			// Strings formatted from the fields carry Trusted_Connection=false, so this is true
			// only for a supplied ConnectionString asking for integrated security.
			get { return new SqlConnectionStringBuilder(BuildConnectionString()).IntegratedSecurity; }
		}

		public string BuildConnectionString()
		{
			if (String.IsNullOrEmpty(ConnectionString))
			{
				// With no database the string has no database key at all.
				if (String.IsNullOrEmpty(Database))
				{
					return String.Format(SqlHelper.CONN_STRING_FORMAT_DB_EMPTY,
						QuoteValue(Instance), QuoteValue(UserName), QuoteValue(Password));
				}
				else
				{
				return String.Format(SqlHelper.CONN_STRING_FORMAT, 
					QuoteValue(Instance), QuoteValue(Database), QuoteValue(UserName), QuoteValue(Password));
				}
			}
			return ConnectionString;
		}

		/// <summary>
		/// Wraps a value holding ; = ' or " in double quotes, doubling inner ones: pa;ss"x becomes
		/// "pa;ss""x". Null and plain values pass unchanged.
		/// </summary>
		internal static string QuoteValue(string value)
		{
			if (value == null || value.IndexOfAny(new[] { ';', '=', '\'', '"' }) < 0)
				return value;
			return "\"" + value.Replace("\"", "\"\"") + "\"";
		}

		public static SqlServerOptions ParseConnectionString(string conString)
		{
			SqlServerOptions result = new SqlServerOptions();
			try
			{
				SqlConnectionStringBuilder csb = new SqlConnectionStringBuilder(conString);
				result.Instance = csb.DataSource;
				result.Database = csb.InitialCatalog;
				// Falls back to the "Database" key when Initial Catalog is empty.
				if (String.IsNullOrEmpty(csb.InitialCatalog))
				{
					result.Database = csb["Database"].ToString();
				}
				result.UserName = csb.UserID;
				result.Password = csb.Password;
				// Parsed options are marked to use an existing database; any parse failure returns
				// null instead.
				result.UseExistingDatabase = true;
				return result;
			}
			catch (Exception)
			{
				return null;
			}
		}

		/// <summary>
		/// Reads the level from the message text: the digits before the last character. For a
		/// message ending in "90." this gives "90". Levels of 90 and above pass.
		/// </summary>
		internal ConnTestEnum ValidateDataBase()
		{
			if (String.IsNullOrEmpty(DatabaseCompatibilityLevelString) || DatabaseCompatibilityLevelString.Length < 3)
			{
				return ConnTestEnum.GenericFail;
			}
			// This assumes the level digits are followed by one trailing character.
			int end = DatabaseCompatibilityLevelString.Length - 1;
			int start = end;
			// Walks left from the last character over digits: for "... is 80." the result "80"
			// gives DBCompatibilityLevelWrong; with no digits before the last character the
			// substring is empty and GenericFail results.
			while (start > 0 && Char.IsDigit(DatabaseCompatibilityLevelString[start - 1]))
			{
				start--;
			}
			string result = DatabaseCompatibilityLevelString.Substring(start, end - start);
			int minor = 0;
			if (Int32.TryParse(result, out minor))
			{
				if (minor >= 90)
				{
				return ConnTestEnum.Success;
				}
				return ConnTestEnum.DBCompatibilityLevelWrong;
			}
			return ConnTestEnum.GenericFail;
		}

		internal ConnTestEnum ValidateServerVersion()
		{
			if (String.IsNullOrEmpty(SQLServerVersion))
			{
				return ConnTestEnum.GenericFail;
			}
			// Only the major part is read: "10.50.1600.1" gives 10 and Success, "8.00.2039" gives
			// 8 and ServerVersionWrong, and non-numeric text gives GenericFail.
			string[] version = SQLServerVersion.Split(new char[] { '.' });
			if (version.Length > 0)
			{
				int major = 0;
				if (Int32.TryParse(version[0], out major))
				{
					if (major >= 9)
					{
				return ConnTestEnum.Success;
			}
					return ConnTestEnum.ServerVersionWrong;
				}
			}
			return ConnTestEnum.GenericFail;
		}
	}
}

/*
 * Runs the SQL Server side of the installation: testing a login and server before setup, creating
 * the database and running schema scripts split at GO lines, then adjusting users, logins, CLR and
 * compatibility level. Most methods take a SqlServerOptions, whose BuildConnectionString gives the
 * connection each call opens and closes itself. TestConnection shares one piece of static state
 * with the InfoMessage handler: the options object, set while the compatibility-level query runs
 * and cleared afterward. CreateDatabase drives ExecuteBatch twice, first against master and then
 * against the new database, and ExecuteBatch relies on ReadSql to cut scripts into statements.
 */
using System;
using System.Data.SqlClient;
using ZalteRex.DWizard.Exceptions;
using System.Data.Sql;
using System.Data;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using System.Collections;
using System.Collections.Specialized;
using System.Collections.Generic;
using ZalteRex.DWizard.Database;

namespace ZalteRex.DWizard.Helpers.Database
{
	public class SqlHelper
	{

		/// <summary>
		/// Result of ExecuteBatch; the SQL error numbers below pick SyntaxError or FileExists, and
		/// other SQL errors give Exception.
		/// </summary>
		public enum BatchOperationResult
		{
			Success,
			DBNotFound,
			CantConnect,
			Exception,
			SyntaxError,
			DBExists,
			IncorrectSyntax,
			FileExists
		}

		/// <summary>
		/// Formatted with the database name after its single quotes are doubled, so a'b becomes
		/// a''b and stays inside the N'...' literal.
		/// </summary>
		const string SQLTemplateStingForCheckCompatibilityLevel = "EXEC sp_dbcmptlevel @dbname=N'{0}' ";
		/// <summary>
		/// Run as a stored procedure by SetCompatibilityLevel, with its parameters added by name.
		/// </summary>
		const string SQLTemplateStingForSetCompatibilityLevel = "sp_dbcmptlevel";

		/// <summary>
		/// SQL Server error numbers that ExecuteBatch maps to FileExists (1802) and SyntaxError
		/// (102 and 170).
		/// </summary>
		public const int ERR_FILE_ALREADY_EXISTS = 1802;
		public const int ERR_INVALID_SYNTAX = 102;
		public const int ERR_INVALID_SYNTAX2 = 170;

		/// <summary>
		/// The GO lines let ReadSql split this into a CREATE DATABASE and a USE statement; callers
		/// double any ']' in the name first, so a]b becomes [a]]b].
		/// </summary>
		public const string CREATE_DATABASE_STRING_FORMAT = @"
				CREATE DATABASE [{0}]
				GO				
				USE [{0}]
				GO";

		public const string DEFAULT_DB_NAME = "master";

		/// <summary>
		/// Values are passed through QuoteValue; Trusted_Connection=false means strings built from
		/// these formats use SQL authentication, which SqlServerOptions.TrustedConnection reads
		/// back as false.
		/// </summary>
		public const string CONN_STRING_FORMAT =
			"server={0};Trusted_Connection=false;database={1};uid={2};pwd={3};enlist=false;";

		/// <summary>
		/// Used when Database is empty, so no database is named and the server picks the login's
		/// default one.
		/// </summary>
		public const string CONN_STRING_FORMAT_DB_EMPTY =
						"server={0};Trusted_Connection=false;uid={1};pwd={2};enlist=false;";
		/// <summary>
		/// Holds the last SqlException caught by ExecuteBatch; a later successful batch leaves it
		/// in place.
		/// </summary>
		private static Exception _LastError;
		
		/// <summary>
		/// Cache for GetServerList, filled on the first call.
		/// </summary>
		static List<string> serverList;

		/// <summary>
		/// Lets the static InfoMessage handler reach the options of the TestConnection call in
		/// progress; null at other times.
		/// </summary>
		private static SqlServerOptions ServerOptions
		{
			get;
			set;
		}

		/// <summary>
		/// Connects to the chosen database, or to master when a new one will be created, and
		/// returns the first check that fails: server major version below 9, an existing database
		/// missing (errors 4060 or 15010) or below level 90, or DBExists when the name of a new
		/// database already opens. Other SQL errors give GenericFail; other exceptions propagate.
		/// </summary>
		public static ConnTestEnum TestConnection(SqlServerOptions options, bool isTestDBCapabilityLevel)
		{
			SqlConnection sqlCon = new SqlConnection();
			string dbName = string.Empty;
			ConnTestEnum ret = ConnTestEnum.Success;
			if (options.UseExistingDatabase)
			{
				dbName = options.Database;
			}
			else
			{
				dbName = SqlHelper.DEFAULT_DB_NAME;
			}
			// Pooling=false makes Close end the physical session, so each Open in this method logs
			// in afresh.
			sqlCon.ConnectionString = String.Format(CONN_STRING_FORMAT + ";Pooling=false", SqlServerOptions.QuoteValue(options.Instance), SqlServerOptions.QuoteValue(dbName), SqlServerOptions.QuoteValue(options.UserName), SqlServerOptions.QuoteValue(options.Password));
			try
			{
				sqlCon.Open();
				SqlCommand command = new SqlCommand(options.SqlVersionCommand, sqlCon);
				// Stores the productversion text on options for ValidateServerVersion; an empty
				// value there gives GenericFail.
				options.SQLServerVersion = command.ExecuteScalar().ToString();
				sqlCon.Close();
				ret = options.ValidateServerVersion();
				if (ret == ConnTestEnum.ServerVersionWrong)
				{
					return ret;
				}
				if (options.UseExistingDatabase)
				{
				if (isTestDBCapabilityLevel)
				{
						try
						{
							// getting information about the database compatibility level
							sqlCon.Open();
							// With FireInfoMessageEventOnUserErrors set, messages from
							// sp_dbcmptlevel come through InfoMessage, which copies their text
							// into options.DatabaseCompatibilityLevelString.
							sqlCon.InfoMessage += new SqlInfoMessageEventHandler(InfoMessage);
							sqlCon.FireInfoMessageEventOnUserErrors = true;

							// Must be set before ExecuteScalar, since the handler writes only
							// while this is non-null; finally resets it.
							ServerOptions = options;
							SqlCommand dbCapability = new SqlCommand(string.Format(SQLTemplateStingForCheckCompatibilityLevel, (options.Database ?? string.Empty).Replace("'", "''")), sqlCon);
							dbCapability.ExecuteScalar();
							sqlCon.InfoMessage -= InfoMessage;
							sqlCon.Close();
							ret = options.ValidateDataBase();
							if (ret == ConnTestEnum.DBCompatibilityLevelWrong)
							{
								return ret;
							}
						}
						catch (SqlException ex)
						{
							// Error 15010 from sp_dbcmptlevel becomes DBNotFound; other SQL errors
							// here are swallowed and the result from the version check is kept.
							if (ex.Number == 15010)
							{
								return ConnTestEnum.DBNotFound;
							}
						}
					}
				}
				// Reached whenever UseExistingDatabase is false: if options' own connection
				// string, which names the target database, opens, the database already exists
				// (DBExists); failing to open counts as Success.
				if (dbName == DEFAULT_DB_NAME)
				{
					sqlCon.ConnectionString = options.BuildConnectionString() + ";Pooling=false";
					try
					{
						sqlCon.Open();
						ret = ConnTestEnum.DBExists;
					}
					catch (SqlException)
					{
						ret = ConnTestEnum.Success;
					}
				}
				return ret;
			}
			catch (SqlException sqlExc)
			{
				// 4060 becomes DBNotFound; any other SQL error, a failed login included, gives
				// GenericFail.
				if (sqlExc.Number == 4060)
				{
					return ConnTestEnum.DBNotFound;
				}
				return ConnTestEnum.GenericFail;
			}
			catch (Exception)
			{
				throw;
			}
			finally
			{
				// Closes a connection left open by an early return, such as the DBExists probe,
				// and clears the shared ServerOptions.
				if (sqlCon.State == ConnectionState.Open)
				{
					sqlCon.Close();
				}
				ServerOptions = null;
			}
		}

		public static ConnTestEnum TestConnection(SqlServerOptions options)
		{
			return TestConnection(options, true);
		}

		/// <summary>
		/// Returns SERVERPROPERTY('edition'), the text IsExpress tests, not a version number.
		/// </summary>
		public static string GetSQLServerVersion(SqlServerOptions options)
		{
			SqlConnection conn = new SqlConnection(options.BuildConnectionString());
			SqlCommand command = new SqlCommand("SELECT  SERVERPROPERTY ('edition')", conn);
			string result;
			using (conn)
			{
				conn.Open();
				result = command.ExecuteScalar().ToString();
			}
			return result;
		}

		public static bool IsExpress(string sqlServerVersion)
		{
			// Prefix match ignoring case: "Express Edition (64-bit)" gives true, "Standard
			// Edition" false.
			return sqlServerVersion.StartsWith("Express Edition", StringComparison.CurrentCultureIgnoreCase);
		}

		/// <summary>
		/// Turns on the server-wide 'clr enabled' option, then reads it back; true when the first
		/// row's run_value is 1, false when no row comes back.
		/// </summary>
		public static bool EnableClr(SqlServerOptions options)
		{
			SqlConnection conn = new SqlConnection(options.BuildConnectionString());
			SqlCommand command = new SqlCommand(
				@"EXEC SP_CONFIGURE 'clr enabled', 1 RECONFIGURE EXEC SP_CONFIGURE 'clr enabled'", conn);
			SqlDataReader reader;
			using (conn)
			{
				conn.Open();
				reader = command.ExecuteReader();
				while (reader.Read())
				{
					return ((int)reader["run_value"] == 1);
				}
			}

			return false;
		}

		/// <summary>
		/// Overwrites rather than appends, so with several messages the last one is what
		/// ValidateDataBase parses.
		/// </summary>
		private static void InfoMessage(object sender, SqlInfoMessageEventArgs e)
		{
			if (ServerOptions != null)
			{
				ServerOptions.DatabaseCompatibilityLevelString = e.Message;
			}
		}

		/// <summary>
		/// Returns an open connection the caller hands to Disconnect; only a COMException gives
		/// null, and a SqlException from Open reaches the caller.
		/// </summary>
		public static SqlConnection Connect(SqlServerOptions options)
		{
			SqlConnection conn = new SqlConnection(options.BuildConnectionString());
			try
			{
				if (conn.State == ConnectionState.Closed)
				{
					conn.Open();
				}
			}
			catch (System.Runtime.InteropServices.COMException)
			{
				return null;
			}
			return conn;
		}

		public static void Disconnect(SqlConnection connection)
		{
			if (connection != null)
			{
				connection.Close();
			}
		}

		public static Exception LastError
		{
			get
			{
				return _LastError;
			}
		}

		/// <summary>
		/// Same as ignoreErrors false, so the first failing statement ends the batch.
		/// </summary>
		public static BatchOperationResult ExecuteBatch(SqlServerOptions options, string batchText)
		{
			return ExecuteBatch(options, batchText, false);
		}

		/// <summary>
		/// Replaces $(DatabaseName) literally, splits at GO lines and runs each statement on one
		/// connection. With ignoreErrors, failed statements are skipped; otherwise the first
		/// SqlException stops the batch, goes to LastError and is mapped to a result, while
		/// statements already run stay applied.
		/// </summary>
		public static BatchOperationResult ExecuteBatch(SqlServerOptions options, string batchText, bool ignoreErrors)
		{
			// Called before the try, so a SqlException while connecting reaches the caller instead
			// of being mapped.
			SqlConnection conn = Connect(options);
			try
			{
				if (conn == null)
				{
					return BatchOperationResult.CantConnect;
				}
				if (conn.State != ConnectionState.Open)
				{
					return BatchOperationResult.CantConnect;
				}
				batchText = batchText.Replace("$(DatabaseName)", options.Database);
				foreach (string sql in ReadSql(batchText))
				{
					SqlCommand command = new SqlCommand(sql);
					// 0 means no time limit, so long schema statements are not cut off.
					command.CommandTimeout = 0;
					command.Connection = conn;
					command.CommandType = CommandType.Text;
					try
					{
						command.ExecuteNonQuery();
					}
					catch (SqlException)
					{
						if (!ignoreErrors)
						{
							throw;
						}
					}
				}
			}
			catch (SqlException sqlExc)
			{
				_LastError = sqlExc;
				switch (sqlExc.Number)
				{
					case ERR_INVALID_SYNTAX:
					case ERR_INVALID_SYNTAX2:
						return BatchOperationResult.SyntaxError;
					case ERR_FILE_ALREADY_EXISTS:
						return BatchOperationResult.FileExists;
					default:
						// Unknown errors show a message box and return Exception interactively; in
						// silent mode they are rethrown instead.
						if (!NativeSilentHelper.NativeSilentMode)
						{
							MessageBox.Show(null, String.Format("Unknown Error. Error Number: {0}. ErrorMessage: {1}", sqlExc.Number, sqlExc.Message), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
						}
						else
						{
							throw;
						}
						return BatchOperationResult.Exception;
				}
			}
			catch
			{
				throw;
			}
			finally
			{
				Disconnect(conn);
			}
			return BatchOperationResult.Success;
		}

		/// <summary>
		/// Fill opens and closes the connection itself; returns the first column of the first row
		/// of the first result set, or null when it has no rows.
		/// </summary>
		public static object ExecuteScalar(SqlServerOptions options, string commandText)
		{
			SqlConnection conn = new SqlConnection(options.BuildConnectionString());
			SqlDataAdapter adapter = new SqlDataAdapter(commandText, conn);
			DataSet dataset = new DataSet();

			adapter.Fill(dataset);
			if (dataset.Tables[0].Rows.Count == 0)
			{
				return null;
			}
			return dataset.Tables[0].Rows[0][0];
		}

		/// <summary>
		/// Returns only the first result set; Fill manages the connection.
		/// </summary>
		public static DataTable ExecuteDataTable(SqlServerOptions options, string commandText)
		{
			SqlConnection conn = new SqlConnection(options.BuildConnectionString());
			SqlDataAdapter adapter = new SqlDataAdapter(commandText, conn);
			DataSet dataset = new DataSet();

			adapter.Fill(dataset);
			return dataset.Tables[0];
		}

		/// <summary>
		/// Cuts a script into statements at lines that read GO after trimming, in any case. It
		/// splits on '\r' only, so each later piece keeps a leading '\n' that Trim ignores in the
		/// GO test; non-blank lines are joined with a leading space and empty pieces skipped. For
		/// "A\r\nGO\r\nB" it returns " A" and " \nB".
		/// </summary>
		public static StringCollection ReadSql(string strRes)
		{
			char crLf = "\r".ToCharArray(0, 1)[0];
			StringCollection strCol = new StringCollection();
			string line = "";
			string ret = "";
			string[] strSplit = strRes.Split(crLf);
			for (int i = 0; i < strSplit.Length; i++)
			{
				line = strSplit[i];
				if (line != null &&
					line != "")
				{
					// Leaving this loop on a GO line keeps i there, and the for loop's increment
					// then steps past it.
					while (line.Trim().ToUpper() != "GO" &&
						line != null)
					{
						if (line.Trim().Length > 0)
						{
							ret += " " + line;
						}
						i++;
						// A last statement with no GO after it is still added below.
						if (i == strSplit.Length)
						{
							break;
						}
						line = strSplit[i];
					}
					if (ret.Trim().Length > 0)
					{
						strCol.Add(ret);
					}
					ret = "";
				}
			}
			return strCol;
		}

		/// <summary>
		/// Enumerates SQL Server instances on the network once and caches them sorted by server
		/// name, as Server\Instance when an instance name is given; later calls return the same
		/// list, even an empty one.
		/// </summary>
		public static List<string> GetServerList()
		{
			if (serverList == null)
			{
				serverList = new List<string>();

				DataTable sources = SqlDataSourceEnumerator.Instance.GetDataSources();
				foreach (DataRow rowInfo in sources.Select(String.Empty, "ServerName ASC"))
				{
					string serverName = rowInfo["ServerName"].ToString();
					if (!String.IsNullOrEmpty(rowInfo["InstanceName"].ToString()))
						serverName += String.Format(@"\{0}", rowInfo["InstanceName"]);
					serverList.Add(serverName);
				}
			}
			return serverList;
		}

		/// <summary>
		/// Names from master.dbo.sysdatabases, sorted with the default string comparer.
		/// </summary>
		public static string[] GetDatabaseList(SqlServerOptions options)
		{
			ArrayList dbNames = new ArrayList();
			SqlConnection conn = Connect(options);
			try
			{
				SqlCommand command = new SqlCommand("SELECT name FROM master.dbo.sysdatabases");
				command.Connection = conn;
				command.CommandType = CommandType.Text;
				SqlDataReader reader = command.ExecuteReader();
				while (reader.Read())
				{
					dbNames.Add(reader["name"].ToString());
				}
			}
			finally
			{
				Disconnect(conn);
			}
			dbNames.Sort();

			string[] ret = new string[dbNames.Count];
			dbNames.CopyTo(ret, 0);
			return ret;
		}

		/// <summary>
		/// Creates the database named in options against master, then runs batchText against it;
		/// any failure, a schema result other than Success included, becomes
		/// InstallationAbortedException after a message box in interactive mode.
		/// </summary>
		public static bool CreateDatabase(SqlServerOptions options, string batchText, bool allowDuplicateTaskNames)
		{
			string DBCreateName = options.Database;
			string bckconn = options.ConnectionString;
			// An empty ConnectionString is stored without parsing and makes BuildConnectionString
			// format from the fields, so setting Database to master sends CREATE DATABASE to
			// master.
			options.ConnectionString = String.Empty;
			options.Database = DEFAULT_DB_NAME;
			try
			{
				string patern = @"\$\(DatabaseName\)";
				Regex regEx = new Regex(patern, RegexOptions.Compiled);
				MatchEvaluator replaceNameEvaluator = new MatchEvaluator(match => DBCreateName);
				// Inserting the name through a MatchEvaluator keeps '$' sequences in it from being
				// read as replacement patterns.
				batchText = regEx.Replace(batchText, replaceNameEvaluator);

				// The name is bracket-escaped for the [..] identifier in the template.
				ExecuteBatch(options, string.Format(SqlHelper.CREATE_DATABASE_STRING_FORMAT, (DBCreateName ?? string.Empty).Replace("]", "]]")));
				options.Database = DBCreateName;
				// Restoring a non-empty saved string runs the setter's parse again, copying its
				// server, database and credentials back over the fields.
				options.ConnectionString = bckconn;

				BatchOperationResult schemaResult = ExecuteBatch(options, batchText);
				if (schemaResult != BatchOperationResult.Success)
				{
					throw new Exception(string.Format("The database schema script failed: {0}", schemaResult));
				}
				if (allowDuplicateTaskNames)
				{
					// Drops UQ_TT_Tasks_Name so task names may repeat.
					ExecuteBatch(options, "ALTER TABLE [TT_Tasks] DROP CONSTRAINT [UQ_TT_Tasks_Name]");
				}
			}
			catch (Exception e)
			{
				if (!NativeSilentHelper.NativeSilentMode)
				{
					MessageBox.Show(string.Format("Critical error during installation: '{0}'.", e.Message), "ZalteRex .NET Deployment Wizard",
						MessageBoxButtons.OK,
						MessageBoxIcon.Error);
				}
				throw new InstallationAbortedException(string.Format("Critical error during installation: '{0}'.", e.Message));
			}
			return true;
		}

		/// <summary>
		/// Sets the same encrypted password on every row of TT_Users, as there is no WHERE clause;
		/// a null from Encrypt is stored as an empty string.
		/// </summary>
		public static bool UpdatePasswords(SqlServerOptions options, string password)
		{
			SqlConnection conn = Connect(options);
			try
			{
				SqlCommand command = new SqlCommand("UPDATE TT_Users SET [Password] = @password");
				command.Parameters.AddWithValue("@password", (object)ZalteRex.Web.Security.TTSecurity.Encrypt(password) ?? string.Empty);
				command.Connection = conn;
				command.CommandType = CommandType.Text;
				command.ExecuteNonQuery();
			}
			finally
			{
				Disconnect(conn);
			}
			return true;
		}

		/// <summary>
		/// Gives the ASP.NET worker's account a login and db_owner rights in the database. Only a
		/// web application that connects with integrated Windows authentication needs it; with SQL
		/// authentication it connects as the SQL user and nothing is done.
		/// </summary>
		public static void AddASPNetLogin(SqlServerOptions options)
		{
			if (!options.TrustedConnection)
				return;
			// The SID from EnvironmentHelper, ASPNET or Network Service, turned into the account
			// name used as the login.
			string login = EnvironmentHelper.ASPNETSID.Translate(typeof(System.Security.Principal.NTAccount)).Value;
			SqlConnection conn = Connect(options);
			try
			{
				// Login and database user are added only when missing; the db_owner membership is
				// requested on every call.
				SqlCommand command = new SqlCommand(@"IF NOT EXISTS (SELECT * FROM master.dbo.syslogins WHERE loginname = @login) EXEC sp_grantlogin @login
					IF USER_ID(@login) IS NULL EXEC sp_grantdbaccess @login
					EXEC sp_addrolemember 'db_owner', @login", conn);
				command.Parameters.AddWithValue("@login", login);
				command.ExecuteNonQuery();
			}
			finally
			{
				Disconnect(conn);
			}
		}

		/// <summary>
		/// Changes only the row with UserID 1; a null email is stored as an empty string.
		/// </summary>
		public static bool UpdateAdminEmail(SqlServerOptions options, string email)
		{
			SqlConnection conn = Connect(options);
			try
			{
				SqlCommand command = new SqlCommand("UPDATE TT_Users SET [EMail] = @email WHERE UserID = 1");
				command.Parameters.AddWithValue("@email", (object)email ?? string.Empty);
				command.Connection = conn;
				command.CommandType = CommandType.Text;
				command.ExecuteNonQuery();
			}
			finally
			{
				Disconnect(conn);
			}
			return true;
		}

		/// <summary>
		/// Calls sp_dbcmptlevel for options.Database and returns true only when its return value is
		/// 0; any exception gives false.
		/// </summary>
		public static bool SetCompatibilityLevel(SqlServerOptions options, int compatibilityLevel)
		{
			SqlConnection conn = null;
			try
			{
				conn = new SqlConnection();
				conn.ConnectionString = options.BuildConnectionString() + ";Pooling=false";
				conn.Open();

				SqlCommand myCommand = new SqlCommand(SQLTemplateStingForSetCompatibilityLevel, conn);
				myCommand.CommandType = CommandType.StoredProcedure;

				SqlParameter parameterDatabaseName = myCommand.Parameters.Add(
									   "@dbname",
									   SqlDbType.NVarChar);
				parameterDatabaseName.Value = options.Database;

				SqlParameter parameterCompatibilityLevel = myCommand.Parameters.Add(
								   "@new_cmptlevel",
								   SqlDbType.Int);
				parameterCompatibilityLevel.Value = compatibilityLevel;

				SqlParameter parameterReturnValue = myCommand.Parameters.Add(
								   "@return_value",
								   SqlDbType.Int);
				// Replaced by the procedure's return value once ExecuteNonQuery completes.
				parameterReturnValue.Value = -2;
				parameterReturnValue.Direction = ParameterDirection.ReturnValue;

				myCommand.ExecuteNonQuery();
				conn.Close();


				// if 0 - procedure executed succesfully
				return ((int)parameterReturnValue.Value == 0);
			}
			catch (Exception)
			{
			}
			finally
			{
				// Closes the connection when an exception left it open.
				if (conn.State == ConnectionState.Open)
				{
					conn.Close();
				}
			}
			return false;
		}
	}
}

/*
 * Installs, upgrades and identifies a SQL Server database for the application through the
 * SqlServerOptions held in _options. PerformClean creates the database unless an existing one is
 * chosen, adds the ASP.NET login, then writes the admin password and notification settings.
 * PerformDemo runs PerformClean and then loads demo data on top. GetVersion detects the schema
 * version; callers then call CheckUpgradeStep or PerformUpgradeStep repeatedly, each call moving
 * one version forward, until it returns Unknown. Failures are stored in _lastEx for LastException
 * rather than thrown, except in the demo path after PerformClean.
 */
using System;
using System.Reflection;
using System.Data;

using Solvetix.Core.Mapping;
using Solvetix.Core.Data;

using ZalteRex.Web.Security;
using ZalteRex.DWizard.Helpers.Database;

namespace ZalteRex.DWizard.Database
{
	public partial class SqlServerInstaller : IDbInstaller, IDbDefValues
	{
		private System.Exception _lastEx = null;

		public System.Exception LastException
		{
			get { return _lastEx; }
		}

		SqlServerOptions _options = new SqlServerOptions();
		bool solvetixRunning = false;
		public SqlServerInstaller()
		{
		}

		#region IDbInstaller Interface
		public IDbOptions Options
		{
			get
			{
				return _options;
			}
			set
			{
				// Any IDbOptions that is not a SqlServerOptions throws InvalidCastException here.
				_options = (SqlServerOptions)value;
			}
		}

		public string Name
		{
			get 
			{
				string s = "Microsoft SQL Server";
				// With new-database and SQL-login options the result is "Microsoft SQL Server,
				// create a new database, SQL authentication".
				if( Options as SqlServerOptions != null )
				{
					if( ((SqlServerOptions)Options).UseExistingDatabase ) 
						s += ", using existing database";
					else
						s += ", create a new database";
					if( ((SqlServerOptions)Options).TrustedConnection )
						s += ", integrated Windows authentication";
					else
						s += ", SQL authentication"; 
				}
				return s;
			}
		}

		DateTime _oldprojectscreationdate;
		public DateTime OldProjectsCreationDate
		{
			get { return _oldprojectscreationdate; }
			set { _oldprojectscreationdate = value; }
		}

		public InstallerResult PerformClean()
		{
			string strCreate = Resourcer.GetStringResource("CreateDB.sql");
			SqlServerOptions opt = (Options as SqlServerOptions);

			try
			{
				if( !opt.UseExistingDatabase ) 
					SqlHelper.CreateDatabase(opt , strCreate, Selection.AllowDuplicateTaskNames);
                
				SqlHelper.AddASPNetLogin(opt);

				// UpdateAdminPassword sets UseExistingDatabase to true, so the caller's options no
				// longer ask for database creation after this call.
				UpdateAdminPassword();
				UpdateNotifSettings();
				return InstallerResult.Success;
			}
			catch(Exception ex)
			{
				_lastEx = ex;
				return InstallerResult.Failure;
			}
		}

		public InstallerResult PerformDemo()
		{
			if( InstallerResult.Success == PerformClean() )
			{
				string s = Resourcer.GetStringResource("demo_sql.sql");
				SqlServerOptions opt = (Options as SqlServerOptions);
				// Set here as well, because the demo script is a batch against the database
				// PerformClean just made.
				opt.UseExistingDatabase = true;

				SqlHelper.ExecuteBatch(opt, s);

				//=========UPDATING PASSWORDS for all users
				initSolvetix();
				IDataProvider provider = Solvetix.Core.Configuration.Provider; 

				// Every user, including the admin set by PerformClean, ends up with the encrypted
				// demo password.
				provider.ExecuteNonQuery(provider.GetGenericCommand("UPDATE TT_Users SET Password = ?", new object[] { ZalteRex.Web.Security.TTSecurity.Encrypt(Selection.DemoPassword)}));

				//==========SHIFT Time Entry dates to current
				RefreshDemoData(opt);


				UpdateNotifSettings();
				return InstallerResult.Success;
			}
			return InstallerResult.Failure;
		}

		public VersionEnum GetVersion()
		{
			try
			{
				// The version is packed into one integer, e.g. Major 4, Minor 0, Build 9 gives
				// 40009, which maps to V409; 40004 and 40005 both map to V404.
				object o = SqlHelper.ExecuteScalar( (SqlServerOptions)Options , "SELECT Major * 10000 + Minor*100 + Build FROM TT_Version");
				switch( (int)o )
				{
					case 30203:
						return VersionEnum.V323;
					case 30204:
						return VersionEnum.V324;
					case 30205:
						return VersionEnum.V325;
					case 30206:
						return VersionEnum.V326;
					case 30207:
						return VersionEnum.V327;
					case 40001:
						return VersionEnum.V401;
					case 40002:
						return VersionEnum.V402;
					case 40004:
					case 40005:
						return VersionEnum.V404;
					case 40006:
						return VersionEnum.V406;
					case 40007:
						return VersionEnum.V407;
					case 40008:
						return VersionEnum.V408;
					case 40009:
						return VersionEnum.V409;
					case 40011:
						return VersionEnum.V4011;
					case 40012:
						return VersionEnum.V4012;
					case 40013:
						return VersionEnum.V4013;
					case 40015:
						return VersionEnum.V4015;
					case 40016:
						return VersionEnum.V4016;
				}
			}
			catch
			{}

			// Probes run from newest to oldest, because older tables also exist in newer schemas;
			// if the TT_Version probe came first, a 3.2.2 database would be reported as V320RC1.
			if( QuerySucceeds("SELECT TreatAsCompleted FROM DD_Statuses") )
				return VersionEnum.V322;
			if( QuerySucceeds("SELECT Major, Minor FROM TT_Version") )
				return VersionEnum.V320RC1;
			if( QuerySucceeds("SELECT ShowCompletedTasks FROM TT_UserOps WHERE OptionID=(SELECT MAX(OptionID) FROM TT_UserOps)") )
				return VersionEnum.V310;
			if( QuerySucceeds("SELECT * FROM TT_Payments") )
				return VersionEnum.V30;
			if( QuerySucceeds("SELECT * FROM TT_Projects") )
				return VersionEnum.V291;

			return VersionEnum.Unknown;
		}

		public VersionEnum CheckUpgradeStep(VersionEnum fromVersion)
		{
			// Check mode only reports the next version and runs no SQL.
			return DoUpgradeInt( fromVersion, true ); 
		}

		public VersionEnum PerformUpgradeStep(VersionEnum fromVersion)
		{
			return DoUpgradeInt( fromVersion, false ); 
		}

		/// <summary>
		/// Each case names the script for one step and its target; both V310 and V320RC1 lead to
		/// V322, so the two paths join there.
		/// </summary>
		private VersionEnum DoUpgradeInt(VersionEnum fromVersion , bool check) 
		{
			string s;
			VersionEnum dest;
			switch(fromVersion)
			{
				case VersionEnum.V291:
					dest = VersionEnum.V30;
					s = Resourcer.GetStringResource("291-30x.sql");
					break;
				case VersionEnum.V30:
					dest = VersionEnum.V310;
					s = Resourcer.GetStringResource("30x-31x.sql");
					break;
				case VersionEnum.V310:
					dest = VersionEnum.V322;
					s = Resourcer.GetStringResource("31x-322.sql");
					// Every GETDATE() in this script becomes a fixed literal, e.g. '2005-03-01
					// 00:00:00', so rows it fills get OldProjectsCreationDate instead of the time
					// of the upgrade.
					s = s.Replace("GETDATE()", "'" + OldProjectsCreationDate.ToString("yyyy-MM-dd HH:mm:ss") + "'");
					break;
				case VersionEnum.V320RC1:
					dest = VersionEnum.V322;
					s = Resourcer.GetStringResource("32RC1-322.sql");
					break;
				case VersionEnum.V322:
					dest = VersionEnum.V323;
					s = Resourcer.GetStringResource("322-323.sql");
					break;
				case VersionEnum.V323:
					dest = VersionEnum.V324;
					s = Resourcer.GetStringResource("323-324.sql");
					break;
				case VersionEnum.V324:
					dest = VersionEnum.V325;
					s = Resourcer.GetStringResource("324-325.sql");
					break;
				case VersionEnum.V325:
					dest = VersionEnum.V326;
					s = Resourcer.GetStringResource("325-326.sql");
					break;
				case VersionEnum.V326:
					dest = VersionEnum.V327;
					s = Resourcer.GetStringResource("326-327.sql");
					break;
				case VersionEnum.V327:
					dest = VersionEnum.V401;
					s = Resourcer.GetStringResource("327-401.sql");
					break;
				case VersionEnum.V401:
					dest = VersionEnum.V402;
					s = Resourcer.GetStringResource("401-402.sql");
					break;
				case VersionEnum.V402:
					dest = VersionEnum.V404;
					s = Resourcer.GetStringResource("402-404.sql");
					break;
				case VersionEnum.V404:
					dest = VersionEnum.V406;
					s = Resourcer.GetStringResource("404-406.sql");
					break;
				case VersionEnum.V406:
					dest = VersionEnum.V407;
					s = Resourcer.GetStringResource("406-407.sql");
					break;
				case VersionEnum.V407:
					dest = VersionEnum.V408;
					s = Resourcer.GetStringResource("407-408.sql");
					break;
				case VersionEnum.V408:
					dest = VersionEnum.V409;
					s = Resourcer.GetStringResource("408-409.sql");
					break;
				case VersionEnum.V409:
					dest = VersionEnum.V4011;
					s = Resourcer.GetStringResource("409-4011.sql");
					break;
				case VersionEnum.V4011:
					dest = VersionEnum.V4012;
					s = Resourcer.GetStringResource("4011-4012.sql");
					break;
				case VersionEnum.V4012:
					dest = VersionEnum.V4013;
					s = Resourcer.GetStringResource("4012-4013.sql");
					break;
				case VersionEnum.V4013:
					dest = VersionEnum.V4015;
					s = Resourcer.GetStringResource("4013-4015.sql");
					break;
				case VersionEnum.V4015:
					dest = VersionEnum.V4016;
					s = Resourcer.GetStringResource("4015-4016.sql");
					break;
					
				default:
					//unable to upgrade from that version
					return VersionEnum.Unknown;
			}
			SqlServerOptions sOpt;
			if(  check ) 
				return dest;
			sOpt = (Options as SqlServerOptions); 
			try
			{
				// A batch that reports failure without throwing still returns Unknown, with
				// SqlHelper.LastError kept as the last exception.
				if( SqlHelper.BatchOperationResult.Success != SqlHelper.ExecuteBatch( sOpt , s ))
				{
					_lastEx = SqlHelper.LastError;
					return VersionEnum.Unknown;		
				}
				else
				{
					return dest;
				}
			}
			catch(Exception ex)
			{
				_lastEx = ex;
				return VersionEnum.Unknown;
			}

		}

		#endregion
		#region Internal methods
		/// <summary>
		/// Used only to test whether a table or column exists; the scalar result is ignored and any
		/// exception means false.
		/// </summary>
		private bool QuerySucceeds(string sql)
		{
			try
			{
				SqlHelper.ExecuteScalar( (SqlServerOptions)this.Options, sql);
				return true;
			}
			catch
			{
				return false;
			}
		}

		private void UpdateAdminPassword()
		{
			//3. Set admin password
			((SqlServerOptions)Options).UseExistingDatabase = true;
			// Single quotes in the encrypted value are doubled so the value stays inside the SQL
			// string literal; only UserID 1 is changed.
			SqlHelper.ExecuteBatch( ((SqlServerOptions)Options) , "UPDATE TT_Users SET [Password]= '" + ZalteRex.Web.Security.TTSecurity.Encrypt(Selection.AdminPassword).Replace("'", "''") +"' WHERE UserID = 1" );		}

		private void initSolvetix()
		{
			// The Solvetix configuration is set up once per installer; later calls reuse the
			// provider.
			if( solvetixRunning ) 
				return;
			Solvetix.Core.Configuration.FileHelper = new InstallerFileHelper();
			Solvetix.Core.Configuration.StorageMode = Solvetix.Core.Configuration.StorageModeEnum.Database;
			// The data provider, entity and mapper assemblies are loaded from the installed bin
			// folder, so the application files must already be in place.
			Solvetix.Core.Configuration.DataProviders.Add("SQL" , Assembly.LoadFrom(Selection.InstallDir + "\\bin\\ZalteRex.DataFacade.SqlProvider.dll"));
			Solvetix.Core.Configuration.EntityAssemblies.Add( Assembly.LoadFrom(Selection.InstallDir + "\\bin\\ZalteRex.BusinessLogic.Entities.dll"));
			Solvetix.Core.Configuration.MapperAssemblies.Add(Assembly.LoadFrom(Selection.InstallDir + "\\bin\\ZalteRex.DataFacade.dll"));
			Solvetix.Core.Configuration.ReloadMappers();

			// The connection string is taken after the mappers are reloaded and reflects the
			// options at the first call only.
			Solvetix.Core.Configuration.ConnectionString = Options.BuildConnectionString();
			solvetixRunning = true;
		}

		private void UpdateNotifSettings()
		{
			initSolvetix();
			IDataProvider provider = Solvetix.Core.Configuration.Provider; 

			provider.ExecuteNonQuery(provider.GetGenericCommand(
				@"UPDATE TT_Options SET EmailAccount = ?,
						EmailPassword = ?, EmailServer = ?, FromName = ?, FromAddress = ?",
				new object[] {	Selection.NotificationsEmailUser ?? string.Empty, 
								Selection.NotificationsEmailPassword ?? string.Empty, 
								Selection.NotificationsEmailServer ?? string.Empty,
								Selection.NotificationsFromName ?? string.Empty,
								Selection.NotificationsFromAddress ?? string.Empty}));
		}
		#endregion
	}
}

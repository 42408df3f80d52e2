/*
 * Installs a web application and its database, reporting progress as it goes. Install runs the web
 * part first: unpack files, create a license, build the IIS virtual folder, prepare the attachment
 * folder and precompile. It then runs the database part: clean, demo or stepwise upgrade, plus
 * session-state setup. Last it writes configuration and the launch shortcut. Which steps run
 * depends on flags in SilentHelper and NativeSilentHelper and on the shared static Selection
 * state, which the steps both read and update. Progress goes out through ActionUpdate as action
 * numbers 1 to 7, and failures go to the ReportError overloads.
 */
using System;
using System.IO;
using System.Diagnostics;
using System.Windows.Forms;
using System.Security.Cryptography;
using Microsoft.Win32;
using System.Data.SqlClient;
using ICSharpCode.SharpZipLib.Zip;
using ICSharpCode.SharpZipLib.Core;
using ICSharpCode.SharpZipLib.BZip2;
using ZalteRex.DWizard.Database;
using ZalteRex.DWizard.Helpers;
using ZalteRex.DWizard.Exceptions;
using RenmeVio.ZalteRex.Service.Enums;
using Microsoft.Practices.EnterpriseLibrary.Logging;
using System.Threading.Tasks;
using System.Data;

namespace ZalteRex.DWizard
{
	/// <summary>
	/// Runs one installation through Install, raising ActionUpdate for step and per-file progress
	/// and InstallFinished once a virtual directory exists.
	/// </summary>
	public class Installer
	{
		public event ActionUpdateEventHandler ActionUpdate;
		public event InstallFinishedEventHandler InstallFinished;
		/// <summary>
		/// Running count of files handled by OnProcessFile, reported as the current position
		/// against numOfFiles.
		/// </summary>
		private int curFile;
		public int numOfFiles;
		/// <summary>
		/// Set at the end of the web part; Install raises InstallFinished only when this is
		/// non-null.
		/// </summary>
		VirtualDirectoryInfo VirtualDirectory { get; set; }
		/// <summary>
		/// Matches the highest action number passed to OnActionUpdate, so a progress bar sized from
		/// NumberOfActions reaches its end at "Writing configuration" (7).
		/// </summary>
		private int _numberOfActions = 7;

		public Installer()
		{
		}

		/// <summary>
		/// Writes URL file to installation folder
		/// </summary>
		/// <param name="address"></param>
		public void ModifyURLFile(string address)
		{
			StreamWriter sw = null;
			try
			{
				// The second argument false truncates any existing file, so the shortcut always
				// holds exactly the two lines written below.
				sw = new StreamWriter(Selection.InstallDir + "\\ep.url", false);
				sw.WriteLine("[InternetShortcut]");
				sw.WriteLine("URL=http://" + address);
			}
			finally
			{
				// The writer is closed in finally so the file handle is released even if a write
				// throws.
				if (sw != null)
					sw.Close();
			}
		}


		///<summary>
		/// Gets last DBVersion
		////</summary>
		public static VersionEnum LastVersion
		{
			get {
				// Enum.GetValues returns members sorted by their unsigned underlying value, so the
				// last element is the member with the largest such value, not simply the one
				// declared last.
				Array versionArray = Enum.GetValues(typeof(VersionEnum));
				return (VersionEnum)versionArray.GetValue((versionArray.Length -1));
			}
		}

		public int NumberOfActions
		{
			get
			{
				return _numberOfActions;
			}
		}

		///<summary>
		/// raises ActionUpdate event
		/// <param name="currentAction"> string indicateing current installaation action </param>
		/// </summary>
		protected virtual void OnActionUpdate(string currentAction, int actionNumber)
		{
			// Checking for null first keeps raising safe when no handler is subscribed.
			if (ActionUpdate != null)
				ActionUpdate(this, new ActionUpdateEventArgs(currentAction, actionNumber));
		}

		///<summary>
		/// raises FileActionUpdate event
		/// <param name="fileCount"> total count of files </param>
		/// <param name="fileNumber"> current file number (in sequence) </param>
		/// </summary>
		protected virtual void OnFileActionUpdate(int fileCount, int fileNumber)
		{
			if (ActionUpdate != null)
			{
				// File progress shares the ActionUpdate event and is told apart by IsFileUpdate;
				// ActionNumber carries the file index, for example 40 of FileCount 120.
				ActionUpdateEventArgs e = new ActionUpdateEventArgs();
				e.IsFileUpdate = true;
				e.FileCount = fileCount;
				e.ActionNumber = fileNumber;
				ActionUpdate(this, e);
			}
		}
		///<summary>
		/// raises OnInstallFinished event
		/// </summary>
		protected virtual void OnInstallFinished(VirtualDirectoryInfo vdir)
		{
			if (InstallFinished != null)
				InstallFinished(this, new InstallFinishedEventArgs(vdir));
		}

		/// <summary>
		/// used to sanitize the destination folder before writing new files and folders
		/// </summary>
		public void OnProcessFile(object sender, ScanEventArgs e)
		{
			// Used as a scan handler, with e.Name taken as a path relative to the install folder.
			string fileName = Selection.InstallDir + "\\" + e.Name;
			if (File.Exists(fileName))
			{
				FileInfo file = new FileInfo(fileName);
				// Only read-only files are removed here; the attribute must be cleared first,
				// because File/FileInfo deletion of a read-only file throws
				// UnauthorizedAccessException. Writable files are left for the extractor to
				// overwrite.
				if ((file.Attributes & FileAttributes.ReadOnly) == FileAttributes.ReadOnly)
				{
					file.Attributes = FileAttributes.Normal;
					// Refresh reloads the cached attributes before Delete.
					file.Refresh();
					file.Delete();
				}
			}
			// The counter advances for every entry, existing or not, so progress tracks entries
			// scanned.
			curFile++;
			OnFileActionUpdate(numOfFiles, curFile);
		}

		/// <summary>
		/// Handles an exception that occured during the installation. Exits the program.
		/// </summary>
		public static void ReportError(Exception ex)
		{
			if (ex == null)
			{
				// A null exception is turned into a generic message and routed through the string
				// overload, which shows a message box and exits.
				ReportError("Unhandled exception");
				return;
			}

			// Native silent callers get the original exception back and handle it themselves, so
			// nothing is shown or logged here.
			if (NativeSilentHelper.NativeSilentMode)
			{
				throw ex;
			}
			else if (SilentHelper.SilentMode)
			{
				// In silent mode this branch only logs and writes the error; it does not set
				// App.result or call Application.Exit.
				Logger.Write(string.Format("Error Message: {0}", ex.ToString()), "Error");
				SilentHelper.WriteError(ex.ToString());
			}
			// This is rather a way to break from usual error handling path in order to gain better control over flow of logic
			else if (ex is InstallationAbortedException)
			{
				// Aborts carry their own ShowMessage flag, so an abort can end the run without a
				// message box.
				ReportError(ex.ToString(), ((InstallationAbortedException)ex).ShowMessage);
			}
			else
			{
				ReportError(ex.ToString());
			}
		}
		/// <summary>
		/// Reports critical error, exits
		/// </summary>
		/// <param name="message">text message to display</param>
		public static void ReportError(string message)
		{
			// Defaults to showing the message box.
			ReportError(message, true);
		}
		/// <summary>
		/// Reports critical error, exits
		/// </summary>
		/// <param name="message">text message to display</param>
		/// <param name="showMessage">if true, displays message in message box</param>
		public static void ReportError(string message, bool showMessage)
		{
			if (SilentHelper.SilentMode)
			{
				Logger.Write(string.Format("Error Message: {0}", message), "Error");

				SilentHelper.WriteError(message);
				// make the install code know that error occured
				App.result = 1;
				// quit is this is silent install
				Application.Exit();
				return;
			}

			// The failure code is set before the message box so it holds however the dialog is
			// closed.
			App.result = 1;

			if (showMessage)
			{
				MessageBox.Show("Critical error during installation: " + message,
					"ZalteRex .NET Deployment Wizard", MessageBoxButtons.OK, MessageBoxIcon.Stop);
			}
			// Application.Exit only asks the message loops to end; control still returns to the
			// caller, which is why callers throw after reporting.
			Application.Exit();
		}

		public void RunScript()
		{
			// The script is taken from the Content folder beside the wizard executable and run
			// under wscript.exe with its path quoted, so spaces in the path survive.
			string path = Path.Combine(Application.StartupPath, @"Content\AddMimeTypes.vbs");
			ProcessStartInfo psi = new ProcessStartInfo();
			psi.FileName = "wscript.exe";
			psi.Arguments = "\"" + path + "\"";
			psi.CreateNoWindow = true;
			Process run = Process.Start(psi);
			try
			{
				// WaitForInputIdle throws InvalidOperationException for a process with no message
				// loop, which a script host may lack, so that case is ignored.
				run.WaitForInputIdle();
			}
			catch (InvalidOperationException)
			{
			}
			// Waits at most 60000 ms (one minute); if the script is still running after that, the
			// method returns anyway.
			run.WaitForExit(60000);
		}

		/// <summary>
		/// Web Application install
		/// </summary>
		private void InstallWebApp()
		{
			// Database-only native silent installs skip the whole file and license phase.
			if (!(NativeSilentHelper.NativeSilentMode && NativeSilentHelper.NativeInstallType == NativeSilentHelper.InstallType.DatabaseOnly))
			{
				// setup attachments folder if in silent mode
				// details are set up in environment helper
				if (NativeSilentHelper.NativeSilentMode || SilentHelper.SilentMode)
				{
					EnvironmentHelper.SetupNewAttachmentsFolder();
				}
				// unpacking files
				OnActionUpdate("Unpacking files", 1);
				// ActivatePreinstall skips unpacking, because the files are expected to be in
				// place already.
				if (SilentHelper.EPInstallMode != SilentHelper.InstallMode.ActivatePreinstall)
				{
					InstallerFileHelper.InstallFiles(this);
				}
				// A license is made only for non-upgrade runs: not when Selection.DBMode is
				// Upgrade, and in silent mode not when the requested database type is Upgrade.
				// PreInstall mode also skips it.
				if (Selection.DBMode != DBMode.Upgrade)
				{
					if (!SilentHelper.SilentMode || SilentHelper.DBInstallType != SilentHelper.DBType.Upgrade)
					{
						// creating license
						OnActionUpdate("Creating license", 2);
						if (!(NativeSilentHelper.NativeSilentMode && NativeSilentHelper.NativeInstallType == NativeSilentHelper.InstallType.DatabaseOnly))
							if (SilentHelper.EPInstallMode != SilentHelper.InstallMode.PreInstall)
								LicenseHelper.CreateLicense();
					}
				}
			}

			// making machine key valid if necessary
			if (!(NativeSilentHelper.NativeSilentMode && NativeSilentHelper.NativeInstallType == NativeSilentHelper.InstallType.DatabaseOnly))
				WebConfigHelper.EnsureMachineKeyValid();

			// Everything from here to the end of the method is skipped for database-only native
			// silent installs; vdir stays null in that case.
			if (!(NativeSilentHelper.NativeSilentMode && NativeSilentHelper.NativeInstallType == NativeSilentHelper.InstallType.DatabaseOnly))
			{
				// creating virtual folder
				OnActionUpdate("Creating virtual folder", 3);
				VirtualDirectoryInfo vdir = null;
				if (SilentHelper.SilentMode)
				{
					Selection.ApplicationRoot = SilentHelper.AppRoot;
				}
				// Only NewWebApp mode creates a virtual folder; in any other mode vdir stays null,
				// so VirtualDirectory is null and InstallFinished is not raised.
				if (SilentHelper.EPInstallMode == SilentHelper.InstallMode.NewWebApp)
				{
					if (SilentHelper.SilentMode)
					{
						Trace("Before IIS Create VFolder");
						Selection.ApplicationRoot = SilentHelper.AppRoot;

						WebSiteInfoCollection webSites = IISHelper.GetWebSiteList();
						// Finds the site whose number matches the silent setting, starts from its
						// root and then prefers a child whose name matches ParentVirtualFolder
						// ignoring case. If several sites or children match, the last one wins.
						foreach (WebSiteInfo ws in webSites.Values)
							if (ws.Number == SilentHelper.WebSiteNumber)
							{
								VirtualDirectoryInfo root = IISHelper.GetRootVDir(ws);
								vdir = root;
								foreach (VirtualDirectoryInfo child in root.Children)
									if (child.Name.ToLower() == SilentHelper.ParentVirtualFolder.ToLower())
									{
										vdir = child;
									}
							}

						// obtained virtual directory info
						if (vdir == null)
						{
							throw new InstallationAbortedException("No site found, number=" + SilentHelper.WebSiteNumber.ToString());
						}
						Selection.ParentVirtualFolder = vdir;
						// Int32.MaxValue and a null pool are passed as the auth flags and app pool
						// here, the same values the interactive path uses when no old folder
						// existed.
						vdir = IISHelper.CreateVDir(Selection.VirtualFolderName, Selection.InstallDir, true, Selection.ParentVirtualFolder, null, Int32.MaxValue);
						if (vdir == null)
							throw new InstallationAbortedException("Cannot create virtual folder for website=" + SilentHelper.WebSiteNumber.ToString()
								+ ", parent=" + SilentHelper.ParentVirtualFolder
								+ ", installdir=" + Selection.InstallDir
								+ ", virtual folder=" + Selection.VirtualFolderName);					
						Trace("After IIS Create VFolder");
					}
					else
					{
						string appPoolName = null;
						Int32 authFlags = Int32.MaxValue;
						// The loop runs while retry is false. Success and Ignore set it true to
						// leave; Retry sets it false to try the deletion again; Abort throws.
						bool retry;
						do
						{
							retry = false;
							try
							{
								// An existing folder with the same name is removed before it is
								// recreated. Its AppPoolId and AuthFlags are kept so the new
								// folder gets the same pool and authentication; when none exists,
								// null and Int32.MaxValue go forward.
								vdir = IISHelper.GetVDir(Selection.ParentVirtualFolder.WebSite.Number, Selection.VirtualFolderName);
								if (vdir != null)
								{
									appPoolName = Convert.ToString(vdir.DirectoryEntry.Properties["AppPoolId"].Value);
									authFlags = Convert.ToInt32(vdir.DirectoryEntry.Properties["AuthFlags"].Value);
									IISHelper.RemoveVDir(vdir);
								}
								retry = true;
							}
							catch (Exception exc_vro)
							{
								switch (System.Windows.Forms.MessageBox.Show("There was a problem deleting existing virtual folder on your system during re-creating virtual directory process."
									+ "You can retry deletion attempt, ignore this error or abort ZalteRex installation. If you ignore the error you may need to create virtual directory manually after the installation. Exception details are:"
									+ System.Environment.NewLine
									+ exc_vro.ToString(), "ZalteRex .NET Deployment Wizard",
									MessageBoxButtons.AbortRetryIgnore, MessageBoxIcon.Exclamation))
								{
									case DialogResult.Abort:
										// Throwing is how Abort ends the install; Install's outer
										// catch reports it.
										throw (new InvalidOperationException());
									case DialogResult.Ignore:
										retry = true;
										break;
									case DialogResult.Retry:
										retry = false;
										break;
								}
							}

						} while (!retry);

						try
						{
							vdir = IISHelper.CreateVDir(Selection.VirtualFolderName, Selection.InstallDir, true, Selection.ParentVirtualFolder, appPoolName, authFlags);
							// A null result from CreateVDir and an exception from it both lead to
							// the same Yes/No prompt; No exits and throws to stop the install, and
							// Yes continues without a folder.
							if (vdir == null)
								if (System.Windows.Forms.MessageBox.Show(
									"There was a problem creating the virtual folder on your system. "
										+ "You can still continue installing ZalteRex .NET but you will need to manually create the virtual folder and "
										+ "map it to the folder ZalteRex .NET is being installed to. "
										+ " Would you like to continue? Click 'Yes' to proceed, 'No' to cancel the installation procedure".Replace("installed to.", "installed to." + Environment.NewLine),
									"ZalteRex .NET Deployment Wizard",
									MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) == DialogResult.No)
								{
									Application.Exit();
									throw (new InvalidOperationException());
								}
						}
						catch (Exception exc_vc)
						{
							if (System.Windows.Forms.MessageBox.Show(
									"There was a problem creating the virtual folder on your system. "
										+ "You can still continue installing ZalteRex .NET but you will need to manually create the virtual folder and "
										+ "map it to the folder ZalteRex .NET is being installed to. "
										+ " Would you like to continue? Click 'Yes' to proceed, 'No' to cancel the installation procedure"
										+ exc_vc.ToString(),
									"ZalteRex .NET Deployment Wizard",
									MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) == DialogResult.No)
							{
								Application.Exit();
								throw (new InvalidOperationException());
							}
						}
					}
				}
				// Setup attachments folder
				OnActionUpdate("Setting up attachment folders if necessary", 4);
				// A storage folder is made only when attachments are saved to files and a path was
				// given; AspNetConfig.AddAccess is then called on it with true.
				if (Selection.AttachmentSaveMode == AttachmentSaveModeID.File && !string.IsNullOrEmpty(Selection.DirectoryStorage))
				{
					if (!Directory.Exists(Selection.DirectoryStorage))
						Directory.CreateDirectory(Selection.DirectoryStorage);
					AspNetConfig.AddAccess(Selection.DirectoryStorage, true);
				}

				// precompiling
				OnActionUpdate("Precompiling a web site", 5);
				// PreInstall mode skips precompiling, and the script runs only in interactive
				// installs.
				if (SilentHelper.EPInstallMode != SilentHelper.InstallMode.PreInstall)
					RunAspnetCompiler();
				if (!SilentHelper.SilentMode && !NativeSilentHelper.NativeSilentMode)
					RunScript();
				// The web part ends by storing vdir, which is null unless a folder was created
				// interactively or found and created in silent mode.
				VirtualDirectory = vdir;
			}
			
		}

		/// <summary>
		/// Database install
		/// </summary>
		private void InstallDatabase()
		{
			IDbInstaller i = Selection.DBInstaller;
			// Starts as Success, so modes that run no database step, such as ActivatePreinstall,
			// count as successful.
			InstallerResult result = InstallerResult.Success;

			if (!(NativeSilentHelper.NativeSilentMode && NativeSilentHelper.NativeInstallType == NativeSilentHelper.InstallType.WebAppOnly))
			{
				// Install/upgrade DB
				OnActionUpdate("Performing database installation", 6);
				if (SilentHelper.SilentMode)
				{
					// Silent settings are mapped onto Selection: Existing is a clean install into
					// an existing database, and Upgrade always reuses the existing one.
					switch (SilentHelper.DBInstallType)
					{
						case SilentHelper.DBType.Demo:
							Selection.DBMode = DBMode.Demo;
							break;
						case SilentHelper.DBType.Clean:
							Selection.DBMode = DBMode.Clean;
							Selection.UseExistingDatabase = false;
							break;
						case SilentHelper.DBType.Existing:
							Selection.DBMode = DBMode.Clean;
							Selection.UseExistingDatabase = true;
							break;
						case SilentHelper.DBType.Upgrade:
							Selection.DBMode = DBMode.Upgrade;
							Selection.UseExistingDatabase = true;
							break;
					}
				}
				if (SilentHelper.EPInstallMode != SilentHelper.InstallMode.ActivatePreinstall)
					switch (Selection.DBMode)
					{
						case DBMode.Clean:
							if (Selection.UseExistingDatabase)
							{
								try
								{
									// An existing database keeps its PasswordHashKey so that
									// stored hashes stay valid; any read failure is ignored and
									// the current key is kept.
									Selection.PasswordHashKey = Helpers.Database.SqlHelper.ExecuteScalar((Helpers.Database.SqlServerOptions)Selection.DBInstaller.Options, "SELECT PasswordHashKey FROM TT_Options").ToString();
								}
								catch { }
							}
							result = i.PerformClean();
							i.FixForeignKeyIndexes();
							break;
						case DBMode.Demo:
							result = i.PerformDemo();
							i.FixForeignKeyIndexes();
							break;
						case DBMode.Upgrade:
							// For upgrades the key is read only when the database version is above
							// 2.
							if (Selection.UseExistingDatabase && (int)Selection.DBVersion > 2)
							{
								try
								{
									Selection.PasswordHashKey = Helpers.Database.SqlHelper.ExecuteScalar((Helpers.Database.SqlServerOptions)Selection.DBInstaller.Options, "SELECT PasswordHashKey FROM TT_Options").ToString();
								}
								catch { }
							}
							// NoDBUpgrade leaves result as Success and skips the steps, but the
							// foreign-key indexes are still fixed below.
							if (Selection.NoDBUpgrade == false)
							{
								VersionEnum v = Selection.DBVersion;
								if (v == LastVersion)
								{
									result = InstallerResult.Success;
								}
								else
								{
									// Each PerformUpgradeStep takes the schema from v to a newer
									// version. The loop succeeds on reaching LastVersion and fails
									// when a step does not move forward, for example 5 returning
									// 5, which prevents an endless loop.
									while (true)
									{
										i.FixForeignKeyIndexes();
										VersionEnum newV = i.PerformUpgradeStep(v);
										if (newV == LastVersion)
										{
											result = InstallerResult.Success;
											break;
										}
										else if (newV <= v)
										{
											result = InstallerResult.Failure;
											break;
										}
										else
											v = newV;
									}
								}
							}
							i.FixForeignKeyIndexes();
							break;
					}

				if (SilentHelper.EPInstallMode == SilentHelper.InstallMode.ActivatePreinstall)
				{
					// Activation reads the existing key and then puts the silent user name and
					// email on user 1. Single quotes are doubled for the SQL literal, so O'Neil
					// becomes O''Neil.
					Selection.PasswordHashKey = Helpers.Database.SqlHelper.ExecuteScalar((Helpers.Database.SqlServerOptions)Selection.DBInstaller.Options, "SELECT PasswordHashKey FROM TT_Options").ToString();
					Helpers.Database.SqlHelper.ExecuteBatch((Helpers.Database.SqlServerOptions)Selection.DBInstaller.Options, string.Format("UPDATE TT_Users SET [Name]= '{0}', EMail='{1}' WHERE UserID = 1",
						(SilentHelper.UserName ?? string.Empty).Replace("'", "''"), (SilentHelper.UserEMail ?? string.Empty).Replace("'", "''")));
					i.RefreshDemoData((Helpers.Database.SqlServerOptions)Selection.DBInstaller.Options);
				}

				if (NativeSilentHelper.NativeSilentMode == false && Selection.SessionStateMode == "SQLServer")
				{
					// A connection to master is built from the main credentials to read the server
					// version. Database is then cleared, so the session-state connection string
					// names no database.
					Helpers.Database.SqlServerOptions dbOptions = new Helpers.Database.SqlServerOptions();
					Helpers.Database.SqlServerOptions sso = (Helpers.Database.SqlServerOptions)Selection.DBInstaller.Options;
					dbOptions.Database = "master";
					dbOptions.Instance = sso.Instance;
					dbOptions.UserName = sso.UserName;
					dbOptions.Password = sso.Password;
					Selection.ServerVersion = Helpers.Database.SqlHelper.GetSQLServerVersion(dbOptions);
					dbOptions.Database = "";
					Selection.SessionStateConnString = dbOptions.BuildConnectionString();
					// Express editions get an extra preparation script before the session-state
					// script runs.
					if (Helpers.Database.SqlHelper.IsExpress(Selection.ServerVersion))
						Helpers.Database.SqlHelper.ExecuteBatch(dbOptions, Resourcer.GetStringResource("PrepareSqlExpress.sql"));
					Helpers.Database.SqlHelper.ExecuteBatch(dbOptions, Resourcer.GetStringResource("InstallPersistSqlState.sql"), true);
				}
				// A failed database step is reported and then thrown, so Install's outer catch
				// also sees it.
				if (result == InstallerResult.Failure)
				{
					ReportError(i.LastException);
					throw new InvalidOperationException();
				}
			}
			// UpdateOptions runs after every database mode, including activation; a failure there
			// is reported and rethrown.
			if (!(NativeSilentHelper.NativeSilentMode && NativeSilentHelper.NativeInstallType == NativeSilentHelper.InstallType.WebAppOnly))
				try
				{
					i.UpdateOptions();
				}
				catch (Exception ex)
				{
					ReportError(ex);
					throw ex;
				}
		}

		/// <summary>
		/// Perform site update
		/// </summary>
		public InstallerResult Install()
		{
			try
			{
				if (SilentHelper.SilentMode)
				{
					// The database part runs after the web part: it loads the unpacked bin\ and the
					// machine key that the web part sets.
					Task web = Task.Factory.StartNew(() => InstallWebApp());
					// With OnlyOnRanToCompletion, a faulted web part cancels the database
					// continuation. WaitAll then throws an AggregateException, and its first inner
					// exception is reported.
					Task[] installParts = { 
						web,
						web.ContinueWith(t => InstallDatabase(), TaskContinuationOptions.OnlyOnRanToCompletion)
					};

					try
					{
						Task.WaitAll(installParts);
					}
					catch (AggregateException ex)
					{
						ReportError(ex.InnerException);
						return InstallerResult.Failure;
					}
				}
				else
				{
					// Interactive runs stay on the calling thread, because the web part shows
					// message boxes and pumps messages.
					InstallWebApp();
					InstallDatabase();
				}

				// The configuration step and InstallFinished are skipped only for database-only
				// native silent installs.
				if (!(NativeSilentHelper.NativeSilentMode && NativeSilentHelper.NativeInstallType == NativeSilentHelper.InstallType.DatabaseOnly))
				{
					OnActionUpdate("Writing configuration", 7);
					try
					{
						WebConfigHelper.WriteFile();
						if (!SilentHelper.SilentMode)
						{
							// The Start-menu shortcuts are made only in interactive installs.
							modifyUrlFile();
						}
					}
					catch (Exception ex)
					{
						ReportError(ex);
						throw (new InvalidOperationException());
					}
					if (VirtualDirectory != null)
					{
						OnInstallFinished(VirtualDirectory);
					}
				}
				return InstallerResult.Success;
			}
			catch (Exception ex)
			{
				// Native silent mode rethrows so the host sees the failure; otherwise the error is
				// reported and Failure is returned.
				if (NativeSilentHelper.NativeSilentMode)
				{
					throw ex;
				}
				ReportError(ex);
				return InstallerResult.Failure;
			}
		}

		private static void RunAspnetCompiler()
		{
			if (SilentHelper.SilentMode)
				return;
			// Precompiling is skipped when no framework path is found or aspnet_compiler.exe is
			// missing there.
			string vrs = IISHelper.GetFrameworkPath();
			if (vrs != null)
			{
				string comp = Path.Combine(vrs, "aspnet_compiler.exe");
				if (File.Exists(comp))
				{
					Process run = Process.Start(new ProcessStartInfo()
					{
						FileName = comp,
						Arguments = "-v /" + Selection.VirtualFolderName + " -nologo",
						UseShellExecute = false,
						RedirectStandardOutput = false,
						RedirectStandardInput = false,
						RedirectStandardError = false,
						CreateNoWindow = true,
						WindowStyle = ProcessWindowStyle.Hidden
					});
					if (run != null)
					{
						// Polling every 200 ms with DoEvents keeps the wizard window responsive
						// while the compiler runs.
						while (!run.WaitForExit(200))
						{
							System.Windows.Forms.Application.DoEvents();
						}
						run.Close();
					}
				}
			}
		}

		private static void modifyUrlFile()
		{
			StreamWriter sw = null;
			try
			{
				sw = new StreamWriter(Selection.InstallDir + "\\EP.url", false);
				sw.WriteLine("[InternetShortcut]");
				sw.WriteLine("URL=http://" + Selection.ParentVirtualFolder.WebSite.URL +
					Selection.ParentVirtualFolder.FullName + Selection.VirtualFolderName + "/Default.aspx");
			}
			finally
			{
				if (sw != null)
					sw.Close();
			}

			string pgs = Environment.GetFolderPath(Environment.SpecialFolder.Programs);
			string epf = pgs + "\\ZalteRex .NET";
			// The Start-menu folder is deleted recursively and recreated, so shortcuts from an
			// earlier install do not remain.
			if (Directory.Exists(epf))
				Directory.Delete(epf, true);
			Directory.CreateDirectory(epf);

			// The launch entry points at the .url file just written and uses the install folder's
			// icon; the rest use shell32 icon 13.
			ShellLinkHelper.Update(epf, Selection.InstallDir + "\\EP.url", "Launch ZalteRex .NET",
				Path.Combine(Selection.InstallDir, "icon.ico"), true);
			ShellLinkHelper.Update(epf, "http://www.product-vendor.example/pricing.asp", "Buy ZalteRex .NET", @"%WINDIR%\system32\shell32.dll,13", true);
			ShellLinkHelper.Update(epf, "http://www.product-vendor.example/Forums/", "ZalteRex .NET Forums", @"%WINDIR%\system32\shell32.dll,13", true);
			ShellLinkHelper.Update(epf, "http://www.product-vendor.example", "ZalteRex .NET Site", @"%WINDIR%\system32\shell32.dll,13", true);
			ShellLinkHelper.Update(epf, "http://www.product-vendor.example/support.asp", "ZalteRex .NET Support", @"%WINDIR%\system32\shell32.dll,13", true);
		}

		public static void Trace(string text)
		{
		}
	}
}

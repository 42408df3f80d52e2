using System;
using System.Collections.Generic;
using System.Reflection;
using System.IO;
using System.Windows.Forms;
using ZalteRex.DWizard;
using ZalteRex.DWizard.Helpers;
using ZalteRex.DWizard.Helpers.Database;
using ZalteRex.DWizard.Database;
using RenmeVio;

namespace ZalteRex.DWizard
{
    /// <summary>
    /// Entry point and silent-install API for the installer; state for the wizard run is kept in
    /// static fields, so only one install can be configured per process.
    /// </summary>
    public class App
    {
        /// <summary>
        /// Exit code returned by Main after the wizard closes; set to 1 when the licence is
        /// declined.
        /// </summary>
        public static int result = 0;

        public static bool AppClosing = false;

        public enum TroubleModeEnum { Blank, Error }
        /// <summary>
        /// The troubleshooting forms' choice: a blank page or an error page.
        /// </summary>
        public static TroubleModeEnum TroubleMode = TroubleModeEnum.Blank;

        /// <summary>
        /// if user goes back or Install.
        /// </summary>
        public static bool GoingBack = false;

        private static bool _debugMode = false;
        public static bool DebugMode
        {
            get { return _debugMode; }
        }

        /// <summary>
        /// Windows Forms dialogs and the wizard need a single-threaded apartment.
        /// </summary>
        [STAThread]
        public static int Main(string[] args)
        {
            // Silent settings must be read before the OS check so that SilentMode is known before
            // any wizard-only checks run.
            SilentHelper.Init();

            System.Windows.Forms.Application.EnableVisualStyles();

            if (!Conditions.IsOSVersionSupported())
            {
                MessageBox.Show("Unsupported operating system version. Please use OS WinXP with SP2 or later", "OS version", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                Application.Exit();
                return 0;
            }


            // Silent mode returns before the single-instance, IIS and ASP.NET checks, so those are
            // never made for a silent install.
            if (SilentHelper.SilentMode)
            {
                return ProcessInSilentMode();
            }

            if (!Conditions.CheckOneInstance())
            {
                MessageBox.Show("Another instance of ZalteRex .NET installer is already running. Cannot continue.", "ZalteRex .NET Installer", MessageBoxButtons.OK, MessageBoxIcon.Stop);
                Application.Exit();
                return 0;
            }

            // Without ADSI access to IIS nothing can be configured, so setup stops here instead of
            // failing later in the wizard.
            if (!IISHelper.CheckADSI())
            {
                if (Conditions.IsVista())
                {
                    VistaEnableIIS6capabilityForm form = new VistaEnableIIS6capabilityForm();
                    Form child = null;

                    // No wizard form is open yet at this point, so child stays null and the dialog
                    // has no owner.
                    foreach (Form f in Application.OpenForms)
                    {
                        if(f is WizardNew)
                        {
                            child = f;
                        }
                    }
                    form.ShowDialog(child);
                    // Marks the app as closing so other code can tell this exit apart from a
                    // normal finish.
                    AppClosing = true;
                    Application.Exit();
                    return 0;
                }

                MessageBox.Show("Can't find IIS or you do not have permissions to access IIS. Please install IIS and restart setup. If IIS is installed check that the installer is run under the administrative credentials.", "ZalteRex .NET Installer", MessageBoxButtons.OK, MessageBoxIcon.Stop);
                Application.Exit();
                return 0;
            }

            try
            {
                // On every idle the message queue is pumped again, keeping the UI responsive
                // during long steps.
                Application.Idle += new EventHandler(Application_Idle);
                AppDomain.CurrentDomain.UnhandledException += new UnhandledExceptionEventHandler(CurrentDomain_UnhandledException);

                // Only an exact first argument "debug" turns on DebugMode; any other argument is
                // ignored.
                if (args.Length > 0 && args[0] == "debug")
                {
                    _debugMode = true;
                }

                // The package must sit next to the executable; returning 1 reports failure to the
                // caller.
                if (!File.Exists(Path.GetDirectoryName(Application.ExecutablePath) + @"\ZalteRex.zip"))
                {
                    MessageBox.Show(
                        "Can't locate ZalteRex.zip. Aborting... in " + EnvironmentHelper.ApplicationFolder,
                    "ZalteRex .NET Deployment Wizard", MessageBoxButtons.OK, MessageBoxIcon.Stop);
                    return 1;
                }

                if (!AspNetConfig.CheckMachineConfig())
                {
                    MessageBox.Show("Could not locate ASP.NET machine configuration file. Is ASP.NET installed?",
                    "ZalteRex .NET Deployment Wizard", MessageBoxButtons.OK, MessageBoxIcon.Stop);
                    return 1;
                }
            }
            catch (Exception exc)
            {
                // Any failure during these checks is shown and exits with 0, not 1.
                MessageBox.Show(exc.ToString());
                return 0;
            }

            LicenseForm licenseForm = new LicenseForm();
            licenseForm.BringToFront();
            // Declining the licence ends setup with exit code 1 before the wizard opens.
            if (licenseForm.ShowDialog() == DialogResult.Cancel)
            {
                result = 1;
                return result;
            }

            Application.Run(new WizardNew());
            return result;
        }

        /// <summary>
        /// Fills Selection from the silent settings and runs the install; returns 0 on success, 1
        /// on failure.
        /// </summary>
        static int ProcessInSilentMode()
        {
            try
            {
                // Uses the assembly location rather than Application.ExecutablePath so the check
                // also works when this code is called as a library.
                if (!File.Exists(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) + @"\ZalteRex.zip"))
                {
                    SilentHelper.WriteError("No ZalteRex.zip file in installer dir");
                    return 1;
                }

                Selection.AdminOwnPassword = false;
                Selection.AttachmentMode = AttachmentMode.Database;
                Selection.DBMode = Database.DBMode.Clean;
                Selection.InstallDir = SilentHelper.RootDir;
                Selection.IsHosted = true;
                Selection.DBInstaller = new SqlServerInstaller();
                SqlServerOptions options = (SqlServerOptions)Selection.DBInstaller.Options;
                options.Database = SilentHelper.DBName;
                options.UseExistingDatabase = false;
                options.Instance = SilentHelper.DBServer;
                options.UserName = SilentHelper.DBUser;
                options.Password = SilentHelper.DBPassword;

                // Set connection string.
                options.ConnectionString = NativeSilentHelper.DBConnectionString;

                Selection.NotificationsEnabled = true;
                Selection.NotificationsEmailServer = SilentHelper.NotifServer;
                // An empty user means no SMTP authentication, so user and password are left unset;
                // a null user is not empty and enables authentication.
                if (SilentHelper.NotifUser != "") {
                    Selection.NotificationsPerformSMTP = true;
                    Selection.NotificationsEmailUser = SilentHelper.NotifUser;
                    Selection.NotificationsEmailPassword = SilentHelper.NotifPassword;
                }
                Selection.NotificationsFromName = SilentHelper.NotifFromName;
                Selection.NotificationsFromAddress = SilentHelper.NotifFromEMail;
                if (SilentHelper.DBInstallType == SilentHelper.DBType.Upgrade || SilentHelper.DBInstallType == SilentHelper.DBType.Existing)
                {
                    // Runs before the connection string is read so that Selection.ConnectionString
                    // reflects the upgrade check.
                    WizardHelper.checkUpgradeMode();
                    if (NativeSilentHelper.NativeSilentMode)
                    {
                        // Set connection string.
                        options.ConnectionString = Selection.ConnectionString;
                        // Only the Existing type reuses the database; Upgrade keeps
                        // UseExistingDatabase false.
                        if (SilentHelper.DBInstallType == SilentHelper.DBType.Existing) 
                        {
                            options.UseExistingDatabase = true;
                        }
                    }
                }
                Selection.VirtualFolderName = SilentHelper.Alias;
                Installer inst = new Installer();
                if (Wizards.Success != inst.Install())
                {
                    return 1;
                }
                return 0;
            }
            catch (Exception ex)
            {
                // Callers of the native API get the exception itself instead of an exit code.
                if (NativeSilentHelper.NativeSilentMode)
                {
                    throw;
                }
                SilentHelper.WriteError(ex.ToString());
                return 1;
            }
        }

        /// <summary>
        /// Installs ZalteRex in silent mode using provided settings.
        /// </summary>
        /// <param name="parameters">A dictionary containing silent isntall settings. 
        /// use "GetSilentInstallParameters" to get details about keys in this dictionary.</param>
        public static int InstallInSilentMode(Dictionary<string, object> parameters)
        {
            // Parameters are checked first, then copied into the silent settings, then the shared
            // silent install runs.
            NativeSilentHelper.CheckParameters(parameters, NativeSilentHelper.InstallType.All);
            NativeSilentHelper.AddParametersToSelection(parameters, NativeSilentHelper.InstallType.All);
            return ProcessInSilentMode();
        }

        /// <summary>
        /// Installs ZalteRex database in silent mode using provided settings.
        /// </summary>
        /// <param name="parameters">A dictionary containing silent isntall settings. 
        /// use "GetSilentInstallParameters" to get details about keys in this dictionary.</param>
        public static int InstallInSilentModeDatabaseOnly(Dictionary<string, object> parameters)
        {
            NativeSilentHelper.CheckParameters(parameters, NativeSilentHelper.InstallType.DatabaseOnly);
            NativeSilentHelper.AddParametersToSelection(parameters, NativeSilentHelper.InstallType.DatabaseOnly);
            return ProcessInSilentMode();
        }

        /// <summary>
        /// Installs ZalteRex web application in silent mode using provided settings.
        /// </summary>
        /// <param name="parameters">A dictionary containing silent isntall settings. 
        /// use "GetSilentInstallParameters" to get details about keys in this dictionary.</param>
        public static int InstallInSilentModeWebAppOnly(Dictionary<string, object> parameters)
        {
            NativeSilentHelper.CheckParameters(parameters, NativeSilentHelper.InstallType.WebAppOnly);
            NativeSilentHelper.AddParametersToSelection(parameters, NativeSilentHelper.InstallType.WebAppOnly);
            return ProcessInSilentMode();
        }

        /// <summary>
        /// Returns a string list of paramters that can be used for silent install.
        /// </summary>
        public static List<string> GetSilentInstallParameters()
        {
            return NativeSilentHelper.GetSilentInstallParameters(NativeSilentHelper.InstallType.All);
        }

        /// <summary>
        /// Returns a string list of paramters that can be used for databse only silent install.
        /// </summary>
        public static List<string> GetSilentInstallParametersDatabaseOnly()
        {
            return NativeSilentHelper.GetSilentInstallParameters(NativeSilentHelper.InstallType.DatabaseOnly);
        }

        /// <summary>
        /// Returns a string list of paramters that can be used for web application only silent install.
        /// </summary>
        public static List<string> GetSilentInstallParametersWebAppOnly()
        {
            return NativeSilentHelper.GetSilentInstallParameters(NativeSilentHelper.InstallType.WebAppOnly);
        }

        #region Obsolete methods

        /// <summary>
        /// Installs ZalteRex in silent mode using provided settings.
        /// </summary>
        /// <param name="ApplicationExecutablePath">Path to the setup executable.</param>
        /// <param name="RootDir">Completly qualified installation path, including the web application name.</param>
        /// <param name="Alias">Virtual directory alias in IIS.</param>
        /// <param name="DBServer">Database server name or IP address.</param> 
        /// <param name="DBName">Database name.</param>
        /// <param name="DBUser">SQL server user name.</param>
        /// <param name="DBPassword">SQL server user password.</param>
        /// <param name="DBInstallType">see SilentHelper.DBType enum.</param>
        /// <param name="NotifServer">SMTP enabled mail server for notifications.</param>
        /// <param name="NotifUser">Username for notifications SMTP server - leave empty if the mail server doesn't require authentication 
        /// or for current security credentials.</param>
        /// <param name="NotifPassword">Password for notfications SMTP server - leave empty if not required or 
        /// current security credentials are used.</param>
        /// <param name="NotifFromName">Name or display name of the sender</param>
        /// <param name="NotifFromEMail">E-mail address of the sender</param> 
        public static int InstallInSilentMode(
            string ApplicationExecutablePath,
            string RootDir,
            string Alias,
            string DBServer,
            string DBName,
            string DBUser,
            string DBPassword,
            SilentHelper.DBType DBInstallType,
            string NotifServer,
            string NotifUser,
            string NotifPassword,
            string NotifFromName,
            string NotifFromEMail
        ) 
        {
            try
            {
                if (!File.Exists(Path.GetDirectoryName(ApplicationExecutablePath) + @"\ZalteRex.zip"))
                {
                    SilentHelper.WriteError("No ZalteRex.zip file in installer dir");
                    return 1;
                }

                Selection.AdminOwnPassword = false;
                Selection.AttachmentMode = AttachmentMode.Database;
                Selection.DBMode = Database.DBMode.Clean;
                Selection.InstallDir = RootDir;
                Selection.IsHosted = true;
                Selection.DBInstaller = new SqlServerInstaller();
                SqlServerOptions options = (SqlServerOptions)Selection.DBInstaller.Options;
                options.Database = DBName;
                options.UseExistingDatabase = false;
                options.Instance = DBServer;
                options.UserName = DBUser;
                options.Password = DBPassword;

                if (DBInstallType == SilentHelper.DBType.Upgrade)
                {
                    // Only an upgrade sets the password hash key; clean installs keep whatever
                    // value Selection already holds.
                    Selection.PasswordHashKey = "AutoGenerate,IsolateApps";
                }

                Selection.NotificationsEnabled = true;
                Selection.NotificationsEmailServer = NotifServer;
                if (NotifUser != "")
                {
                    Selection.NotificationsPerformSMTP = true;
                    Selection.NotificationsEmailUser = NotifUser;
                    Selection.NotificationsEmailPassword = NotifPassword;
                }
                Selection.NotificationsFromName = NotifFromName;
                Selection.NotificationsFromAddress = NotifFromEMail;

                Selection.VirtualFolderName = Alias;
                Installer inst = new Installer();
                if (Wizards.Success != inst.Install())
                {
                    return 1;
                }
                return 0;
            }
            catch (Exception ex)
            {
                SilentHelper.WriteError(ex.ToString());
                return 1;
            }
        }

        /// <summary>
        /// Application.DoEvents on each idle event lets pending messages run between processing
        /// bursts.
        /// </summary>
        static void Application_Idle(object sender, EventArgs e)
        {
            Application.DoEvents();
        }

        static void CurrentDomain_UnhandledException(object sender, UnhandledExceptionEventArgs e)
        {
            // Only non-fatal exceptions are shown; when the runtime is terminating no message box
            // appears.
            if (!e.IsTerminating)
            {
                MessageBox.Show(string.Format("Unhandled exception: {0}", e.ExceptionObject));
            }
        }

        #endregion
    }
}

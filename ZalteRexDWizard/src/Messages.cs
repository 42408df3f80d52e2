/*
 * Gathers the wizard's user-facing texts as public constants in one static class, loosely grouped
 * into validation prompts, a general title and error texts. Because they are const, the compiler
 * copies each value into the code that reads it, so changing a text means rebuilding every
 * assembly that uses it. Several entries carry a {0} composite-format slot and must be passed
 * through string.Format with one argument before display, or the braces appear literally. The rest
 * are shown as they stand. Naming mixes MSG_ and ERR_ prefixes with plain names that match
 * ConnTestEnum members.
 */
using System;

namespace ZalteRex.DWizard
{
	/// <summary>
	/// All message strings
	/// </summary>
	public static class Messages
	{
        /// <summary>
        /// Shown when raising the compatibility level fails; unlike the two texts below it, it
        /// takes no format argument.
        /// </summary>
        public const string SetCompatibilityLevelError = "The required DB compatibility level could not be set. The possible reasons include insufficient access rights. Please contact your DB administrator for the required level of access.";
        /// <summary>
        /// The {0} slot sits at the very start, so whatever is formatted in becomes a prefix with
        /// no separator added, and the caller must supply any spacing. It shares its name with
        /// ConnTestEnum.DBCompatibilityLevelWrong.
        /// </summary>
        public const string DBCompatibilityLevelWrong = "{0}ZalteRex .NET requires a compatibility level of 90 or higher. The level will be changed automatically on the next step of the installation.";
        /// <summary>
        /// {0} takes the server version being reported; the name matches
        /// ConnTestEnum.ServerVersionWrong.
        /// </summary>
        public const string ServerVersionWrong = "The DB server version you selected is {0}. ZalteRex .NET requires Microsoft SQL Server 2005 or later.";
		// validation
		public const string MSG_VDIR_NOT_CREATED = "You must specify virtual folder for ZalteRex .NET before continuing";
		/// <summary>
		/// Worded as a question, so whoever shows it needs an answer from the user before the
		/// directory is recreated.
		/// </summary>
		public const string MSG_EXISTING_VDIR = "Are you sure you want to install ZalteRex .NET to selected virtual directory? The directory will be recreated and its current settings will be lost";
		/// <summary>
		/// Also a question; the text warns that files with the same names as installation files get
		/// replaced.
		/// </summary>
		public const string MSG_FOLDER_EXISTS = "The specified folder exists and is not empty. If the files in the exiting folder have the same name as installation files, they will be replaced. Do you still want to install ZalteRex .NET to the selected folder?";
		public const string MSG_EXIT = "You have chosen to abort the installation procedure. ZalteRex .NET will not be installed on your machine. Would you like to proceed and exit the Deployment Wizard?";
		public const string MSG_PRE_SP2 = "Microsoft SQL Server installation is disabled because SQL Server service pack 2 or later is not installed";
		public const string MSG_ALREADY_UPGRADED = "The selected database is already a valid current version database. Please use the 'Clean installation' mode on the previous page and check 'Use existing database' checkbox";
		/// <summary>
		/// The single quotes around {0} are part of the text, so the inserted version string
		/// appears quoted.
		/// </summary>
		public const string MSG_INVALID_DATABASE_UPGRADING = "The database selected has '{0}' version that can not be upgraded using this installer";
		public const string MSG_INVALID_DATABASE_EXISTING = "The database selected is not a valid current version database";
		/// <summary>
		/// A yes/no question that offers to create the folder instead of only reporting that it is
		/// missing.
		/// </summary>
		public const string MSG_INVALID_FOLDER = "The specified installation folder does not exist. Would you like to create it?";
		public const string MSG_CANT_ACCESS_FODLER = "General error accessing the specified folder or access is denied";
		public const string MSG_CANT_CREATE_FOLDER = "The specified folder cannot be created";
		public const string MSG_MANUAL_DNLD = "Would you like to download Microsoft SQL Server 2005 Express manually?";
		public const string MSG_RESTART_SETUP = "ZalteRex .NET Setup will now exit. Restart the setup after you have followed the instructions on the information page";
		public const string MSG_INVALID_UPGRADE = "The specified folder does not contain ZalteRex .NET files. Upgrade cannot be performed";
		public const string MSG_NETWORK_DRIVE = "Installing to a network drive or share is not supported";
		public const string MSG_IE55_VERSION = "ZalteRex .NET does not support Microsoft Internet Explorer 5.01 and earlier versions.";
		public const string MSG_CHANGING_APP_POOL = "Please note that IIS does not allow to run different versions of ASP.NET under the same application pool. It's recommended that you create a separate application pool for ZalteRex .NET virtual directory if you're running several applications on your server. Please contact support at support@vendor.example if you need any assistance.";
		public const string MSG_PATH_FOR_STORAGE_ISEMPTY = "You should specify a save path";
		public const string MSG_PATH_FOR_STORAGE_DOESNOTEXIST = "The specified path does not exist";

		// general
		public const string APP_TITLE = "ZalteRex .NET Deployment Wizard";

		// error msgs
		public const string ERR_MACHINE_CONFIG = "Could not locate ASP.NET machine configuration file. Is ASP.NET installed?";
		public const string ERR_WEB_CONFIG = "Could not locate ZalteRex .NET configuration file";
		public const string ERR_NO_PARAMS = "No parameters specified, can not continue";
		public const string ERR_INVALID_PARAM_FORMAT = "Invalid command line format. Run the application without parameters to choose your installation folder";
		public const string ERR_ZIP_NOTFOUND = "Can't locate ZalteRex.zip. Aborting...";
		public const string MSG_UNSUPPORTED_OSVERSION = "Unsupported operating system version. Please use OS WinXP with SP2 or later";
		public const string ERR_PRE_SP2 = "ZalteRex .NET Deployment Wizard requires MS SQL Server Service Pack 2 or later";
		public const string MSG_CONN_PASS = "Test passed";
		public const string MSG_CONN_FAIL = "Test failed";
		public const string MSG_DB_EXISTS = "The specified database already exists on the server";
		public const string MSG_DB_NOT_EXISTS = "The specified database was not found on the server";
		public const string MSG_UNSUPPORTED_SQLVERSION = "Unsupported SQL server version. Please use SQL server 2000 with SP3 or later";
		public const string ERR_USER_IS_REQUIRED = "You must specify user name";
		public const string ERR_DB_REQURIED = "You must specify database name";
		/// <summary>
		/// Each of this text and the next three takes one argument: the rejected database name, the
		/// disallowed characters for a database or user name, or the conflicting file name.
		/// </summary>
		public const string ERR_DB_INVALIDNAME = "The following database name is not allowed: {0}. Please specify a valid database name";
		public const string ERR_SPECIAL_SYMBOL = "The following symbols are not allowed for the database name: {0}";
		public const string ERR_SPECIAL_SYMBOL_USERNAME = "The following symbols are not allowed for the user name: {0}";
		public const string ERR_DBFILE_EXISTS = "The specified database name cannot be used because there already is a file named {0} in the SQL Server (MSDE) data folder. Choose another database name";
        /// <summary>
        /// In this regular string literal \\ is a single backslash, so the user sees \msi.
        /// </summary>
        public const string ERR_SSVERSION_NOTSUPPROTED = "This version of MS SQL Server is not supported. Probably you have MSSQL2005 beta version installed. Install full version please. Also you can try to run sqldmosetup.msi file from \\msi folder of ZalteRex.zip file before install.";
		public const string ERR_CLR_HOSTING_DISABLED = "Enabling CLR hosting for your instance of SQL Server requires it to be restarted. Please restart SQL Server manually before continuing.";
		public const string ERR_NOT_EP_FOLDER = "The selected folder does not appear to contain ZalteRex .NET installation";
		/// <summary>
		/// The text names 'Yes' and 'No' buttons, so it only reads correctly in a dialog that
		/// offers exactly those choices; by its wording, Yes continues without the virtual folder.
		/// </summary>
		public const string ERR_VDIR_NOT_CREATED = "There was a problem creating the virtual folder on your system. You can still continue installing ZalteRex .NET but you will need to manually create the virtual folder and map it to the folder ZalteRex .NET is being installed to. Would you like to continue? Click 'Yes' to proceed, 'No' to cancel the installation procedure";
		/// <summary>
		/// It ends with 'Exception details are:', so the exception text is meant to follow it, and
		/// the retry, ignore and abort choices it names have to be offered by the dialog.
		/// </summary>
		public const string ERR_VDIR_NOT_DELETED = "There was a problem deleting existing virtual folder on your system during re-creating virtual directory process.You can retry deletion attempt, ignore this error or abort ZalteRex installation. If you ignore the error you may need to create virtual directory manually after the installation. Exception details are:";

		/// <summary>
		/// Holds a web address rather than display text, and contains no format slot.
		/// </summary>
		public const string UNINSTALL_SURVEY_URL = "http://www.vendor.example/uninstall.asp";
	}
}

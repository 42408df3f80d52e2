/*
 * Keeps every choice made during the wizard as static state behind properties, so pages and
 * install steps share one set of values. A few setters change other state: AttachmentSaveMode and
 * DBMode raise change events, ConnectionString passes parsed options to the selected database
 * installer, and AdminOwnPassword resets the admin password. Several getters work out defaults
 * when read, building service and shared-service addresses from ApplicationRoot when no explicit
 * value was set. GetSelectionReport turns the current choices into a text summary.
 */
using System;
using System.Text;
using ZalteRex.DWizard.Database;
using ZalteRex.DWizard.Helpers;
using ZalteRex.DWizard.Helpers.Database;
using RenmeVio.ZalteRex.Service.Enums;

namespace ZalteRex.DWizard
{
	/// <summary>
	/// Kept apart from AttachmentSaveMode: setting either property does not change the other.
	/// </summary>
	public enum AttachmentMode
	{
		Database,
		FileSystem
	}

	internal partial class Selection
	{
		#region Variables
		/// <summary>
		/// Null until an installer is chosen. ConnectionString and DBVersion dereference it, so it
		/// must be set before either is used.
		/// </summary>
		private static IDbInstaller _installer = null;
		private static AttachmentSaveModeID attachmentSaveMode = AttachmentSaveModeID.Database;
		private static string serverVersion = string.Empty;
		private static string directoryForStorage = string.Empty;
		private static string authenticationMode = "Forms";
		private static DBMode _dbmode = DBMode.Demo;
		private static string _ConnectionString = string.Empty;
		private static bool _nodbupgrade = false;
		/// <summary>
		/// Cache flag for DBVersion: once the installer has been asked, its answer is reused until
		/// ResetDBVersion clears this flag.
		/// </summary>
		private static bool _versionchecked = false;
		private static VersionEnum _dbversion = VersionEnum.Unknown;
		private static bool allowDuplicateTaskNames = false;
		/// <summary>
		/// Null until PasswordHashKey is assigned. An empty assignment makes the setter generate a
		/// random key instead.
		/// </summary>
		private static string _passwordHashKey = null;
		private static string maxRequestLength = "2000000";
		private static string sessionStateMode = string.Empty;
		private static string sessionStateConnString = string.Empty;
		private static string sessionStateCookieless = string.Empty;
		private static string sessionStateTimeout = "600";
		private static string sessionStateServerConnString = "tcpip=127.0.0.1:42424";
		private static VirtualDirectoryInfo _parentVdir = null;
		private static string _vdirName = string.Empty;
		private static string _applicationRoot = string.Empty;
		private static bool _notifEnable = false;
		private static bool _notifSMTPEnable = false;
		private static string _emailServer = string.Empty;
		private static string _emailUser = string.Empty;
		private static string _emailPwd = string.Empty;
		private static string _NotificationsFromName = "ZalteRex .NET Notification System";
		private static string _NotificationsFromAddress = "epnotifier@yourdomain.example";
		private static int _notificationsServerPort = 25;
		private static string publicKey = string.Empty;
		private static string secretKey = string.Empty;
		private static string prefix = string.Empty;
		private static string bucketForStorageFileInAmazonS3 = string.Empty;
		private static bool isHosted = false;
		private static AttachmentMode attachmentMode = AttachmentMode.Database;
		/// <summary>
		/// Default Administrator password; setting AdminOwnPassword to false restores this same
		/// value.
		/// </summary>
		private static string _adminPwd = "admin";
		private static bool _useOwnPassword = false;
		private static string adminEmail = string.Empty;
		private static string _DemoPassword = "epdemo";
		#endregion

		/// <summary>
		/// Private constructor: every member is static, so outside code cannot create instances.
		/// </summary>
		private Selection()
		{
		}

		public static IDbInstaller DBInstaller {get{return _installer;}set{_installer=value;}}
        /// <summary>
        /// Raises AttachmentModeChanged with a null sender on every assignment, even when the value
        /// is unchanged.
        /// </summary>
        public static AttachmentSaveModeID AttachmentSaveMode { get { return attachmentSaveMode; } set { attachmentSaveMode = value; if (AttachmentModeChanged != null) AttachmentModeChanged(null, EventArgs.Empty); } }
        /// <summary>
        /// Parses a member name, or a number, and stores it directly, so unlike AttachmentSaveMode
        /// it raises no event. An unknown name throws.
        /// </summary>
        public static string AttachmentSaveModeString { set { attachmentSaveMode = (AttachmentSaveModeID)Enum.Parse(typeof(AttachmentSaveModeID), value); } }
        public static string ServerVersion { get { return serverVersion; } set { serverVersion = value; } }
        public static string DirectoryStorage { get { return directoryForStorage; } set { directoryForStorage = value; } }

        public static string AuthenticationMode { get { return authenticationMode; } set { authenticationMode = value; } }

		#region DBMode
		public static event EventHandler DBModeChanged;
		/// <summary>
		/// Every assignment calls OnDBModeChanged, so subscribers are notified even when the same
		/// mode is set again.
		/// </summary>
		public static DBMode DBMode
		{
			get{return _dbmode;}
			set
			{
				_dbmode=value;
				OnDBModeChanged();
			}
		}
		#endregion

		
		public static string ConnectionString  
		{
			get{return _ConnectionString;}
			set
			{
				// The setter acts only while the stored string is empty, so the first value wins
				// and later assignments are dropped. DBInstaller must already be set, since a
				// successful parse writes to its Options.
				if(_ConnectionString==string.Empty)
				{
					_ConnectionString=value;
					SqlServerOptions opt;
					// When parsing returns null, the installer's options are left as they were.
					opt=SqlServerOptions.ParseConnectionString(value);
					if(SilentHelper.SilentMode && opt!=null)
					{
						// In silent mode the options also keep the exact string that was passed
						// in.
						opt.ConnectionString=value;
					}
					if(opt!=null)
						{DBInstaller.Options=opt;}
				}
			}
		}

		public static bool NoDBUpgrade
		{
			get{return _nodbupgrade;}
			set{_nodbupgrade=value;}
		}

		
		/// <summary>
		/// The event is static, so handlers receive null as the sender and must read the new value
		/// from DBMode.
		/// </summary>
		static protected void OnDBModeChanged()
		{
			if(DBModeChanged!=null)
				DBModeChanged(null,EventArgs.Empty);
			
		}

		public static void ResetDBVersion() { _versionchecked = false; }
		/// <summary>
		/// Queries the installer on the first read and caches the answer. A value assigned through
		/// the setter is overwritten on that first read if the cache flag is still clear.
		/// </summary>
		public static VersionEnum DBVersion
		{
			get
			{
				if(!_versionchecked)
				{
					_dbversion=DBInstaller.GetVersion();
					_versionchecked=true;
				}
				return _dbversion;
			}
			set{_dbversion=value;}
		}

        public static bool AllowDuplicateTaskNames { get { return allowDuplicateTaskNames; } set { allowDuplicateTaskNames = value; } }

		public static string PasswordHashKey
		{
			get { return _passwordHashKey; }
			set
			{
				// A non-empty value is stored as given, and null also counts as non-empty. An
				// empty string makes the setter build a 64-character hex key from two GUIDs in "N"
				// format, 32 characters each.
				if (value != "") _passwordHashKey = value;
				else
				{
					Guid tmpg = Guid.NewGuid();
					_passwordHashKey = tmpg.ToString("N") + Guid.NewGuid().ToString("N");
				}
			}
		}

		public static string MaxRequestLength { get { return maxRequestLength; } set { maxRequestLength = value; } }

		public static string SessionStateMode { get { return sessionStateMode; } set { sessionStateMode = value; } }
		public static string SessionStateConnString { get { return sessionStateConnString; } set { sessionStateConnString = value; } }
		public static string SessionStateCookieless { get { return sessionStateCookieless; } set { sessionStateCookieless = value; } }
		public static string SessionStateTimeout { get { return sessionStateTimeout; } set { sessionStateTimeout = value; } }

		public static string SessionStateServerConnString { get { return sessionStateServerConnString; } set { sessionStateServerConnString = value; } }

        //DWizard Part Web-site...Web-application
        #region Web-site...Web-application
        
		public static VirtualDirectoryInfo ParentVirtualFolder {get{return _parentVdir;}set{_parentVdir=value;}}


		public static string VirtualFolderName  {get{return _vdirName;}set{_vdirName=value;}}

		public static string ApplicationRoot 
		{
			get{return _applicationRoot;}
			set
			{
				try
				{
					_applicationRoot=value;
				}
				catch (UriFormatException)
				{
				}
			}
		}

		#endregion

        //DWizard Part Notification
        #region Notifications
        
		public static bool NotificationsEnabled {get{return _notifEnable;}set{_notifEnable=value;}}

		public static bool NotificationsPerformSMTP {get{return _notifSMTPEnable;}set{_notifSMTPEnable=value;}}

		public static string NotificationsEmailServer {get{return _emailServer;}set{_emailServer=value;}}

		public static string NotificationsEmailUser {get{return _emailUser;}set{_emailUser=value;}}

		public static string NotificationsEmailPassword {get{return _emailPwd;}set{_emailPwd=value;}}

		public static string NotificationsFromName {get{return _NotificationsFromName;}set{_NotificationsFromName=value;}}
		
		public static string NotificationsFromAddress {get{return _NotificationsFromAddress;}set{_NotificationsFromAddress=value;}}

		public static int NotificationsServerPort { get { return _notificationsServerPort; } set { _notificationsServerPort = value; } }

		#endregion

        //API
        #region API

        public static string PublicKey { get { return publicKey; } set { publicKey = value; } }
        public static string SecretKey { get { return secretKey; } set { secretKey = value; } }
        public static string Prefix { get { return prefix; } set { prefix = value; } }
        public static string BucketForStorageFileInAmazonS3 { get { return bucketForStorageFileInAmazonS3; } set { bucketForStorageFileInAmazonS3 = value; } }


		#endregion

        //DWizard Part Ready to Work
        #region Ready to Work


		public static bool IsHosted { get { return isHosted; } set { isHosted = value; } }
		public static AttachmentMode AttachmentMode { get { return attachmentMode; } set { attachmentMode = value; } }

		public static string AdminPassword { get { return _adminPwd; } set { _adminPwd = value; } }
		/// <summary>
		/// Turning the custom password off discards any AdminPassword set earlier, so set
		/// AdminOwnPassword before AdminPassword.
		/// </summary>
		public static bool AdminOwnPassword { get { return _useOwnPassword; } set {
			_useOwnPassword = value;
			if (!value)
				_adminPwd = "admin"; // Reset admin password to default one
		} }

		public static string AdminEmail { get { return adminEmail; } set { adminEmail = value; } }

		public static string DemoPassword {get{return _DemoPassword;}set{_DemoPassword=value;}}


		#endregion

		/// <summary>
		/// Builds a multi-line summary: the database installer and mode, then the IIS site, folder
		/// and URL, then the notification settings. The Demo line and a custom Administrator
		/// password put those passwords into the text.
		/// </summary>
		public static string GetSelectionReport()
		{
			StringBuilder sb=new StringBuilder();

			sb.Append("Database: ");
			if(DBInstaller!=null)
			{
				sb.Append(DBInstaller.Name + Environment.NewLine);	
			}
			else
        		{
				sb.Append("not selected yet" + Environment.NewLine);
			}
			
			if(DBInstaller != null)
			{
				// Only Clean, Upgrade and Demo produce text; any other mode leaves this line empty
				// before the two line breaks.
				switch(DBMode)
				{
					case DBMode.Clean:
						sb.Append("Clean installation");
						break;
				
					case DBMode.Upgrade:
						sb.Append("Upgrade");
						break;
				
					case DBMode.Demo:
						sb.AppendFormat("Demonstration installation, password for all users: {0}", DemoPassword);
						break;
				}
			}		
			
			// Checked outside the installer test, so it appears even when no installer is
			// selected, starting the line after "not selected yet".
			if (AdminOwnPassword)
				sb.AppendFormat(", custom Administrator password: {0}", AdminPassword);
			
			sb.Append(Environment.NewLine); sb.Append(Environment.NewLine);
				
					
			// The site and URL are reported only when a parent virtual folder was chosen, and the
			// folder-name line is skipped when that name is empty.
			if(ParentVirtualFolder!=null)
			{
				sb.AppendFormat("Web-site: {0}"+Environment.NewLine,ParentVirtualFolder.WebSite);
				if(!string.IsNullOrEmpty(VirtualFolderName))
				{
					sb.AppendFormat("Virtual folder: {0}" + Environment.NewLine, VirtualFolderName);
				}
				sb.AppendFormat("URL: {0}"+Environment.NewLine, ApplicationRoot);
			}
			else
			{
				// No line break is added here; the Append that follows supplies it.
				sb.AppendFormat("IIS settings not given");
			}
			
			sb.Append(Environment.NewLine);
				
			if(NotificationsEnabled )
			{
				sb.Append("E-mail notifications enabled");
				if(NotificationsPerformSMTP)
				{
					sb.Append(", with SMTP authentication"+Environment.NewLine);
				}
				else
				{
					sb.Append(", no authentication"+Environment.NewLine);
				}
			}
			else
			{
				sb.Append("E-mail notifications disabled"+Environment.NewLine);
			}
				
			
			return sb.ToString();
		}

		#region Install MSDE
		private static bool _msdeInstalled =false;//true if msde is installed
		public static bool IsMsdeInstalled {get{return _msdeInstalled;}set
			{_msdeInstalled=value;
		}}

		//msde administrator password, made anew for each run of the wizard
		private static readonly string _msdeSapwd=Guid.NewGuid().ToString("N");
		/// <summary>
		/// There is no setter, so every caller in one run gets the same 32-character value.
		/// </summary>
		public static string MsdeSaPwd {get{return _msdeSapwd;}}

		#endregion
		private static string _installDir=String.Empty;
		public static string InstallDir {get{return _installDir;}set{_installDir=value;}}

		#region Ep4 Compatibility Options
		private static string ep4CompatibilityOptions = "TaskCreatorInMessageNotifications";
		
		public static string Ep4CompatibilityOptions {get{return ep4CompatibilityOptions;}set{ep4CompatibilityOptions=value;}}

		#endregion

		#region Customization Options
		private static string customizationOptions = String.Empty;
		
		public static string CustomizationOptions {get{return customizationOptions;}set{customizationOptions=value;}}

		#endregion

		#region UseActualCompletionDateForDependencies
		/// <summary>
		/// Stored as the string "true" rather than a bool, and assigned values are not checked.
		/// </summary>
		private static string useActualCompletionDateForDependencies = "true";

		public static string UseActualCompletionDateForDependencies { get { return useActualCompletionDateForDependencies; } set { useActualCompletionDateForDependencies = value; } }

		#endregion
		#region UseRichActivityName
		private static string useRichActivityName = "false";

		public static string UseRichActivityName { get { return useRichActivityName; } set { useRichActivityName = value; } }

		#endregion

		#region UseExistingDatabase
      private static bool useExistingDataBase = false;
      public static bool UseExistingDatabase { get { return useExistingDataBase; } set { useExistingDataBase = value; } }

      #endregion

      #region Services
        private static string userServicePath;
        /// <summary>
        /// An explicitly set path, even an empty one, is returned as is. Only null falls back to
        /// ApplicationRoot plus "Services/UserService.svc", adding a slash when the root lacks one.
        /// With the default empty root the result is "/Services/UserService.svc".
        /// </summary>
        public static string UserServicePath
        {
            set { userServicePath = value; }

            get
            {
                string url = userServicePath;

                if (url == null)
                    url = ApplicationRoot + (ApplicationRoot.EndsWith("/") ? "" : "/") + @"Services/UserService.svc";
                return url;
            }
        }

        private static string activityServicePath;
        public static string ActivityServicePath
        {
            set { activityServicePath = value; }

            get
            {
                string url = activityServicePath;

                if (url == null)
                    url = ApplicationRoot + (ApplicationRoot.EndsWith("/") ? "" : "/") + @"Services/ActivityService.svc";
                return url;
            }
        }

        private static string projectServicePath;
        public static string ProjectServicePath
        {
            set { projectServicePath = value; }

            get
            {
                string url = projectServicePath;

                if (url == null)
                    url = ApplicationRoot + (ApplicationRoot.EndsWith("/") ? "" : "/") + @"Services/ProjectService.svc";
                return url;
            }
        }

        private static string apiCommonOperationServicePath;
        /// <summary>
        /// Same fallback, with the file name APIServices.svc.
        /// </summary>
        public static string APICommonOperationServicePath
        {
            set { apiCommonOperationServicePath = value; }

            get
            {
                string url = apiCommonOperationServicePath;

                if (url == null)
                    url = ApplicationRoot + (ApplicationRoot.EndsWith("/") ? "" : "/") + @"Services/APIServices.svc";
                return url;
            }
        }

        private static string accountsControlServicePath;
        /// <summary>
        /// Same fallback, with the file name AccountsControlService.svc.
        /// </summary>
        public static string AccountsControlServicePath
        {
            set { accountsControlServicePath = value; }

            get
            {
                string url = accountsControlServicePath;

                if (url == null)
                    url = ApplicationRoot + (ApplicationRoot.EndsWith("/") ? "" : "/") + @"Services/AccountsControlService.svc";
                return url;
            }
        }

        #endregion

        #region SSO
        private static String baseAddressPrefixFilters;
        /// <summary>
        /// Falls back to ApplicationRoot while unset. The null test runs on every read, so the
        /// result follows later changes to the root.
        /// </summary>
        public static String BaseAddressPrefixFilters
        {
            set { baseAddressPrefixFilters = value; }
            get { return baseAddressPrefixFilters ?? ApplicationRoot; }
        }

        private static string commonOperationsPath;
        public static string CommonOperationsPath
        {
            set { commonOperationsPath = value; }

            get
            {
                string url = commonOperationsPath;

                if (url == null)
                    url = ApplicationRoot.Replace("http:", "https:") + (ApplicationRoot.EndsWith("/") ? "" : "/") + @"SharedServices.svc";
                return url;
            }
        }

        private static string commonOperationsBehaviorsCertificate;
        public static string CommonOperationsBehaviorsCertificate
        {
            // Each certificate setting returns its fallback only while null; an empty string set
            // explicitly is returned as empty.
            get { return commonOperationsBehaviorsCertificate ?? "sharedservices.example"; }
            set { commonOperationsBehaviorsCertificate = value; }
        }

        private static string commonOperationsBehaviorsCertificateStoreLocation;
        public static string CommonOperationsBehaviorsCertificateStoreLocation
        {
            // "LocalMachine", "My" and "FindBySubjectName" match member names of the
            // StoreLocation, StoreName and X509FindType enumerations.
            get { return commonOperationsBehaviorsCertificateStoreLocation ?? "LocalMachine"; }
            set { commonOperationsBehaviorsCertificateStoreLocation = value; }
        }

        private static string commonOperationsBehaviorsCertificateStoreName;
        public static string CommonOperationsBehaviorsCertificateStoreName
        {
            get { return commonOperationsBehaviorsCertificateStoreName ?? "My"; } 
            set { commonOperationsBehaviorsCertificateStoreName = value; }
        }

        private static string commonOperationsBehaviorsCertificateX509FindType;
        public static string CommonOperationsBehaviorsCertificateX509FindType
        {
            get { return commonOperationsBehaviorsCertificateX509FindType ?? "FindBySubjectName"; }
            set { commonOperationsBehaviorsCertificateX509FindType = value; }
        }
      #endregion
      #region Attachment Space

        private static string attachmentsSpace = "1024";
        /// <summary>
        /// A stored "1" reads back as "1024"; any other value, including the default "1024", is
        /// returned as stored.
        /// </summary>
        public static string AttachmentsSpace { get { return attachmentsSpace == "1" ? "1024" : attachmentsSpace; } set { attachmentsSpace = value; } }
        #endregion
	}
}

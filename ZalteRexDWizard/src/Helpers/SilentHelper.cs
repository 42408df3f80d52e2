/*
 * Loads unattended-install settings from an XML file in the working directory into static fields,
 * and the rest of the installer reads them through the static properties below. Init must run
 * first: it sets SilentMode from whether the file exists and, when it does, replaces the field
 * defaults with any attributes it finds. Settings missing from the file keep those defaults, and
 * most properties have setters so later steps can change them. Errors during the install are
 * appended to a log file by WriteError, and Init deletes any earlier log once parsing has finished
 * without an exception.
 */
using System;
using System.IO;
using System.Windows.Forms;
using System.Xml;

namespace ZalteRex.DWizard.Helpers
{
	public class SilentHelper
	{
		#region Variables
		/// <summary>
		/// Both file names are relative, so they resolve against the process's current working
		/// directory.
		/// </summary>
		private const string CONFIGFILENAME = "EPSilentInstall.config";
		private const string LOGFILENAME = "EPSilentInstall.log";
		/// <summary>
		/// Stays false until Init finds the config file, and the public setter lets other code
		/// switch it as well.
		/// </summary>
		private static bool _silentMode = false;
		private static string _alias;
		/// <summary>
		/// Default web root, used when the install element has no rootdir attribute.
		/// </summary>
		private static string _rootdir = @"c:\inetpub\wwwroot\";
		private static string _dbserver;
		private static string _dbname;
		private static string _dbuser;
		private static string _dbpassword;
        private static DBType _dbType = DBType.Demo; // by default, install demo data
		private static string _notifserver;
		private static string _notifuser;
		private static string _notifpassword;
		private static string _notiffromname;
		private static string _notiffromemail;
		/// <summary>
		/// Standard SMTP port, kept when the notifications element gives no smtpport.
		/// </summary>
		private static int _notifSmtpPort = 25;
		/// <summary>
		/// Zero until a web element supplies sitenumber.
		/// </summary>
		private static int _sitenumber;
		private static string _parentvirtualfolder;
		private static string _approot;
		private static string privateKeyFilePath;
		private static string appPool;
		/// <summary>
		/// Defaults to installing the trial license, and only an explicit triallicense attribute
		/// can turn it off.
		/// </summary>
		private static bool _installTrialLicense = true;
		private static string sessionMode = "InProc";
		private static string sessionSQLConnectionString = string.Empty;
		private static string userEMail = "admin@example.com";
		private static string userName = "Administrator";
	    /// <summary>
	    /// Init never reads this from the config file, so only the EPInstallMode setter changes it.
	    /// </summary>
	    private static InstallMode _installMode = InstallMode.Normal;

		#endregion
		public enum InstallMode
		{
			Normal,
			PreInstall,
			ActivatePreinstall,
			NewWebApp
		}

        /// <summary>
        /// Database setup choices. Init fills this by name from the database element's mode
        /// attribute, so the attribute must match a member exactly, for example "Clean".
        /// </summary>
        public enum DBType { Demo, Clean, Existing, Upgrade, NewDB }


	    /// <summary>
	    /// Parses the installation configuration document
	    /// </summary>
	    public static void Init()
        {
            // A missing file means an interactive install: silent mode is switched off and no
            // other setting is touched.
            if (!File.Exists(CONFIGFILENAME))
            {
				SilentMode = false;
				return;
			}

            SilentMode = true;

            XmlDocument doc = new XmlDocument();
			// With no resolver, external DTDs and entities referenced by the file are not fetched
			// while loading.
			doc.XmlResolver = null;
			// Load throws on malformed XML, and the exception leaves Init with SilentMode already
			// set to true.
			doc.Load(CONFIGFILENAME);
			// Only direct children of the root are examined. Comment and text nodes have names
			// such as "#comment", which match no case and fall through the switch.
			foreach(XmlNode node in doc.DocumentElement)
			{
				// Element names are matched without regard to case, but attribute names below are
				// looked up exactly as written, so an attribute spelled "RootDir" would be
				// ignored.
				switch(node.Name.ToLower())
				{
                    case "account":
                        // Each attribute is optional. A missing one leaves the field at its
                        // current value, and a repeated element overwrites values from an earlier
                        // one.
                        if (node.Attributes["name"] != null)
                            _alias = node.Attributes["name"].Value.ToString();
						break;
                    case "install":
                        if (node.Attributes["rootdir"] != null)
							_rootdir=node.Attributes["rootdir"].Value.ToString();
						
						if(node.Attributes["privatekey"]!=null)
                            privateKeyFilePath = node.Attributes["privatekey"].Value.ToString();

						// bool.Parse accepts only "true" or "false" in any letter case and throws
						// on anything else, which ends Init.
						if(node.Attributes["triallicense"]!=null)
                            _installTrialLicense = bool.Parse(node.Attributes["triallicense"].Value);

						if(node.Attributes["useremail"]!=null)
							userEMail=node.Attributes["useremail"].Value.ToString();

						if(node.Attributes["username"]!=null)
							userName=node.Attributes["username"].Value.ToString();

						break;
					case "database":
						if(node.Attributes["server"]!=null)
							_dbserver=node.Attributes["server"].Value.ToString();
						
						if(node.Attributes["user"]!=null)
							_dbuser=node.Attributes["user"].Value.ToString();
						
						if(node.Attributes["password"]!=null)
							_dbpassword=node.Attributes["password"].Value.ToString();
						
						// Enum.Parse also accepts a numeric string, so mode="1" selects Clean. An
						// unknown name throws.
						if(node.Attributes["mode"]!=null)
                            _dbType = (DBType)Enum.Parse(typeof(DBType), node.Attributes["mode"].Value);

                        if(node.Attributes["database"]!=null)
							_dbname=node.Attributes["database"].Value.ToString();
						break;

                    case "notifications":
                        if (node.Attributes["smtpserver"] != null)
							_notifserver=node.Attributes["smtpserver"].Value.ToString();
						
						if(node.Attributes["smtpuser"]!=null)
							_notifuser=node.Attributes["smtpuser"].Value.ToString();
						
						if(node.Attributes["smtppassword"]!=null)
							_notifpassword=node.Attributes["smtppassword"].Value.ToString();
						
						if(node.Attributes["fromname"]!=null)
							_notiffromname=node.Attributes["fromname"].Value.ToString();
						
						if(node.Attributes["fromemail"]!=null)
							_notiffromemail=node.Attributes["fromemail"].Value.ToString();
						
						// int.Parse throws on non-numeric text such as "25a", which ends Init
						// before the old log is deleted.
						if(node.Attributes["smtpport"]!=null)
							_notifSmtpPort=int.Parse(node.Attributes["smtpport"].Value);
						break;
					case "web":
						if(node.Attributes["sitenumber"]!=null)
							_sitenumber=int.Parse(node.Attributes["sitenumber"].Value.ToString());

						if(node.Attributes["parentfolder"]!=null)
							_parentvirtualfolder=node.Attributes["parentfolder"].Value.ToString();

						if(node.Attributes["approot"]!=null)
							_approot=node.Attributes["approot"].Value.ToString();

						if(node.Attributes["apppool"]!=null)
							appPool=node.Attributes["apppool"].Value.ToString();
						break;

					// Only mode and connstring are read; sessionMode keeps "InProc" unless mode is
					// given.
					case "session":
						if (node.Attributes["mode"] != null)
							sessionMode = node.Attributes["mode"].Value.ToString();

						if(node.Attributes["connstring"]!=null)
							sessionSQLConnectionString = node.Attributes["connstring"].Value.ToString();
						break;

				}
			}
			//prepare installation log file to write errors
			File.Delete(LOGFILENAME);

		}





		#region properties
		public static bool SilentMode {get{return _silentMode;}set{_silentMode=value;}}

        public static string Alias { get { return _alias; } set { _alias = value; } }

        public static string RootDir { get { return _rootdir; } set { _rootdir = value; } }

		/// <summary>
		/// The database settings have getters only, so Init is the only place they are filled.
		/// </summary>
		public static string DBServer {get{return _dbserver;}}

		public static string DBName {get{return _dbname;}}

		public static string DBUser {get{return _dbuser;}}

		public static string DBPassword {get{return _dbpassword;}}

		public static DBType DBInstallType { get { return _dbType; } set { _dbType = value; } }

		public static string NotifServer {get{return _notifserver;}set{_notifserver=value;}}

		public static string NotifUser {get{return _notifuser;}set{_notifuser=value;}}

		public static string NotifPassword {get{return _notifpassword;}set{_notifpassword=value;}}

		public static string NotifFromName {get{return _notiffromname;}set{_notiffromname=value;}}

		public static string NotifFromEMail {get{return _notiffromemail;}set{_notiffromemail=value;}}
		
		public static int NotifSmtpPort {get{return _notifSmtpPort;}set{_notifSmtpPort=value;}}

		public static int WebSiteNumber {get{return _sitenumber;}set{_sitenumber=value;}}

		public static string ParentVirtualFolder {get{return _parentvirtualfolder;}set{_parentvirtualfolder=value;}}

		
		public static string AppRoot 
		{
			get
			{
				if (NativeSilentHelper.NativeSilentMode && !string.IsNullOrEmpty(_approot) &&
					!_approot.StartsWith("http://www.") && !_approot.StartsWith("https://www."))
				{
					return _approot.Replace("http://", "http://www.").Replace("https://", "https://www.");
				}
				else
					return _approot;
			}
			set{_approot=value;}
		}

		
		public static string PrivateKeyFilePath {get{return privateKeyFilePath;}set{privateKeyFilePath=value;}}

		public static string AppPool {get{return appPool;}set{appPool=value;}}

		public static bool InstallTrialLicense {get{return _installTrialLicense;}set{_installTrialLicense=value;}}

		public static string SessionMode  {get{return sessionMode;}set{sessionMode=value;}}

		public static string SessionSQLConnectionString {get{return sessionSQLConnectionString;}set{sessionSQLConnectionString=value;}}

		public static string UserEMail {get{return userEMail;}set{userEMail=value;}}
		public static string UserName {get{return userName;}set{userName=value;}}
	    public static InstallMode EPInstallMode {get { return _installMode; } set { _installMode = value; }}

	    #endregion
		/// <summary>
		/// Each call opens the log in append mode, creating it if missing, writes one line and
		/// closes it, so nothing stays open between calls.
		/// </summary>
		public static void WriteError(string msg)
		{
			StreamWriter log = new StreamWriter(LOGFILENAME,true);
            log.WriteLine(msg);
			log.Close();
		}
	}
}

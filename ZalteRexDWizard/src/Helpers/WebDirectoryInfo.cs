/*
 * Turns IIS metabase DirectoryEntry objects into descriptions of web sites and virtual
 * directories. WebSiteInfo takes its name from ServerComment, its number from the entry name, and
 * a host and port string from the first ServerBindings value via extractURL. WebSiteInfoCollection
 * indexes sites by number. Each VirtualDirectoryInfo keeps its parent and site, so paths are
 * rebuilt by walking up the tree. DirectoryEntry fields are NonSerialized, so deserialized copies
 * have them null.
 */
using System;
using System.Collections;
using System.DirectoryServices;

namespace ZalteRex.DWizard.Helpers
{
    [Serializable]
    public class WebSiteInfo
	{
        private string _wsName = string.Empty;
        private string _url = string.Empty;
        private const string DefaultPort = "80";
        private const string DefaultHost = "localHost";
        private int _wsNum;
        [NonSerialized]
        public DirectoryEntry DirectoryEntry;
        public string Name { get { return _wsName; } }
        public int Number { get { return _wsNum; } }
        public string URL { get { return _url; } }
        public string Port { get; private set; }
        public string Host { get; private set; }
        /// <summary>
        /// Reduces an IP:port:host binding to a host with an optional port, setting Host and Port
        /// as side effects; Port is set only when it is not 80. Example without a dot,
        /// ":8080:intranet": the split yields host intranet and port 8080, giving "intranet:8080".
        /// ":80:" returns localHost and leaves Host and Port empty.
        /// </summary>
        private string extractURL(string extractFrom)
        {
            Host = string.Empty;
            Port = string.Empty;
            if (!string.IsNullOrEmpty(extractFrom))
            {
                if (extractFrom.IndexOf('.') <= 0 || extractFrom.IndexOf('.') > extractFrom.IndexOf(':'))
                {
                    string[] parts = extractFrom.Split(':');
                    string host;
                    if (parts.Length >= 3 && parts[2] != "")
                    {
                        Host = parts[2];
                        host = parts[2];
                    }
                    else
                    {
                        host = DefaultHost;
                    }
                    if (parts[1] != DefaultPort)
                    {
                        Port = parts[1];
                        return host + ":" + parts[1];
                    }
                    return host;

                }
            }

            if (extractFrom.Length > 8)
            {
                string retVal = extractFrom.Substring(0, extractFrom.LastIndexOf(':'));
                if (retVal.EndsWith(":" + DefaultPort))
                {
                    string URLwithOutPort = retVal.Substring(0, retVal.Length - 3);
                    if (!URLwithOutPort.Contains(DefaultHost))
                        Host = URLwithOutPort;
                    return URLwithOutPort;

                }
                else
                {
                    Port = retVal.Split(':')[1];
                    return retVal;
                }
            }
            else
            {
                return string.Empty;
            }
           
        }

		public WebSiteInfo(DirectoryEntry createFrom)
		{
            string siteDesc = (string)createFrom.Properties["ServerComment"].Value;
            // The entry name must be numeric, or int.Parse throws a FormatException.
            int siteNum = int.Parse(createFrom.Name);
            _wsName = siteDesc;
            _wsNum = siteNum;
            string ipInfo = string.Empty;
            if (createFrom.Properties["ServerBindings"].Value != null)
            {
                // Several bindings arrive as an array, and only the first is used; with no
                // bindings the URL is empty.
                if(createFrom.Properties["ServerBindings"].Value.GetType().IsArray)
                    ipInfo = (string)((object[])createFrom.Properties["ServerBindings"].Value)[0];
                else
                    ipInfo = (string)(createFrom.Properties["ServerBindings"].Value);
            }
          
            _url = extractURL(ipInfo);
			DirectoryEntry = createFrom;
		}

        public override string ToString()
        {
            return Name;
        }
	}


    public class WebSiteInfoCollection : Hashtable
	{
        public void Add(WebSiteInfo siteInfo)
		{
			// Hashtable.Add throws an ArgumentException if a site with the same number is already
			// present.
			base.Add(siteInfo.Number,siteInfo);
		}
	}

	[Serializable]
	public class VirtualDirectoryInfo
	{
        private VirtualDirectoryInfo _parent;
        [NonSerialized]
        public DirectoryEntry DirectoryEntry;
        private string _name = string.Empty;
        private VirtualDirectoryInfoCollection _children = new VirtualDirectoryInfoCollection();
        private string _path = string.Empty;
        private WebSiteInfo _ws;
        public string Name
        {
            get
            {
                if (Parent == null)
                    return "/";
                else
                    return _name;
            }

        }

        public VirtualDirectoryInfo Parent
        {
            get { return _parent; }
        }

        public VirtualDirectoryInfoCollection Children
        {
            get
            {
                return _children;
            }
        }

        public string FullName
        {
            get
            {
                // Builds the path recursively from the root. A child a of the root gives "/" + "a"
                // + "/" = "/a/", and its child b gives "/a/b/".
                if (Parent != null)
                {
                    return Parent.FullName + Name + "/";
                }
                return "/";
            }
        }

        public string Path { get { return _path; } }

        public bool IsApplication
        {
            get
            {
                // Any failure, such as a null AppRoot value or a null DirectoryEntry after
                // deserialization, is traced and reported as false.
                try
                {
                    return (((string)DirectoryEntry.Properties["AppRoot"].Value).ToLower().EndsWith("root"));
                }
                catch (Exception e)
                {
                    System.Diagnostics.Trace.WriteLine(e.ToString(), "IsApplication");
                }
                return false;
            }
        }

        public WebSiteInfo WebSite { get { return _ws; } }

        public VirtualDirectoryInfo()
        {
        }

        public VirtualDirectoryInfo(DirectoryEntry createFrom, VirtualDirectoryInfo parentDir, WebSiteInfo site)
        {
            _parent = parentDir;
            _name = createFrom.Name;
            DirectoryEntry = createFrom;
            _ws = site;
            // Only entries of KeyType IIsWebVirtualDir get a physical Path; others keep an empty
            // string.
            if ((string)createFrom.Properties["KeyType"].Value == "IIsWebVirtualDir")
                _path = (string)createFrom.Properties["Path"].Value;
        }

        public override string ToString()
        {
            return Name;
        }
	}

	[Serializable]
	public class VirtualDirectoryInfoCollection : ArrayList
	{
		public override void Sort(IComparer comparer)
		{
			base.Sort (comparer);
			// Children are collections of this same type, so each nested Sort repeats this step
			// and the whole tree ends up ordered.
			foreach (VirtualDirectoryInfo current in this)
			{
				if (current.Children.Count > 0)
				{
					current.Children.Sort(comparer);
				}
			}
		}
	}
}

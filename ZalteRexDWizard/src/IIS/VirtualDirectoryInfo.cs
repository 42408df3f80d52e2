/*
 * Represents one node of an IIS site's virtual directory tree, built from a DirectoryEntry, with
 * links to its parent, its children and the site it belongs to. The root node has no parent, and
 * its Name and FullName are both "/". FullName is rebuilt from the parent chain on each read. The
 * DirectoryEntry is not serialized, so after deserialization IsApplication falls back to false.
 */
using System;
using System.DirectoryServices; 
using System.Security.Principal;


namespace ZalteRex.DWizard.IIS 
{
    [Serializable]
    public class VirtualDirectoryInfo
    {
        #region public properties

        public string Name
        {
            get
            {
                if(null == this.Parent)
                    return "/";
                else
                    return this._name;
            }
        }
    
        public VirtualDirectoryInfo Parent
        {
            get{ return this._parent; }
        }

        public VirtualDirectoryInfoCollection Children
        {
            get{ return this._children; }
        }

        public string FullName
        {
            get
            {
                // A child "app" of the root gives "/" + "app" + "/" = "/app/"; its child "img"
                // gives "/app/img/".
                if(null != this.Parent)
                    return this.Parent.FullName + this.Name +"/";
                return "/";

            }
        }



        public string Path
        {
            get { return this._path;}
        }

        public bool IsApplication
        {
            get
            { 
                try
                {
                    // A missing AppRoot, a null DirectoryEntry or any other exception is traced
                    // and read as false.
                    return ((string)this.DirectoryEntry.Properties["AppRoot"].Value).ToLower().EndsWith("root");
                }
                catch(Exception e)
                {
                        System.Diagnostics.Trace.WriteLine(e.ToString() , "IsApplication");
                        return false;
                }
            }
        }

        public WebSiteInfo WebSite
        {
            get { return this._ws;}		
        }
        #endregion

        #region private data members
        private string _name = String.Empty;
        private VirtualDirectoryInfo _parent = null;
        /// <summary>
        /// The constructors do not fill this collection; children must be added by the caller.
        /// </summary>
        private VirtualDirectoryInfoCollection _children = new VirtualDirectoryInfoCollection();
        [NonSerialized] public DirectoryEntry DirectoryEntry = null;
        private string _path = String.Empty;
        private WebSiteInfo _ws = null;
        #endregion

        public VirtualDirectoryInfo()
        {
            
        }

        public VirtualDirectoryInfo(DirectoryEntry createFrom , VirtualDirectoryInfo parentDir , WebSiteInfo site)
        {
            this._parent = parentDir;
            this._name =createFrom.Name;
            this.DirectoryEntry = createFrom;
            this._ws = site;
            // Only virtual directory entries carry a physical Path; for other key types Path stays
            // empty.
            if((string)createFrom.Properties["KeyType"].Value == "IIsWebVirtualDir") 
                this._path = (string)createFrom.Properties["Path"].Value;
        }
        public override string ToString() { return Name; }
    }
}

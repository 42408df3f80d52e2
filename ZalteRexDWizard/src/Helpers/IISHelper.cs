/*
 * Drives the IIS metabase through ADSI DirectoryEntry objects so the installer can detect the IIS
 * version, list web sites, walk and search their virtual and web directory trees, and create or
 * remove virtual directories together with their application pools. CreateVDir is the main path:
 * it adds or reuses a child entry under a parent VirtualDirectoryInfo, sets path, default document
 * and access rights, attaches an application to a new or existing pool, then registers ASP.NET and
 * sets content expiration. State shared by all callers is the cached IIS version and the last
 * exception recorded by CreateVDir. Most methods branch on SilentHelper.SilentMode, which
 * suppresses dialogs and several property tweaks and turns failures into
 * InstallationAbortedException. Directory names in the shared expired list are skipped by the tree
 * walks and get HttpExpires values under newly created directories.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.DirectoryServices;
using System.Windows.Forms;
using Microsoft.Win32;
using System.Diagnostics;
using System.IO;
using System.Collections;
using ZalteRex.DWizard.Exceptions;

namespace ZalteRex.DWizard.Helpers
{
    public class IISHelper
    {
        /// <summary>
        /// IIS7 also stands for major versions 8 and 10, because GetIISVersion maps them to it.
        /// </summary>
        public enum IIS
        {
            NotSpecified,
            IIS5,
            IIS6,
            IIS7
        }
        /// <summary>
        /// Cache for GetIISVersion. It is public and writable, and any value other than
        /// NotSpecified makes GetIISVersion return it without reading the registry.
        /// </summary>
        public static IIS _IISVersion = IIS.NotSpecified;
        /// <summary>
        /// Set only by CreateVDir on its failure paths and never cleared, so after a successful
        /// call it can still hold an older exception.
        /// </summary>
        private static Exception _lastEx = null;

        /// <summary>
        /// Names handled specially throughout: the tree walks skip them, comparing
        /// case-insensitively, and RecursiveSetExpiration gives each one an HttpExpires value under
        /// a new directory.
        /// </summary>
        private static readonly string[] ExpiredDirectoryNames = new[] { "App_Themes", "_Images", "calendar", "Images", "rdDownload", "rdTemplate", "Scripts", "Skins" };

        internal const string IIS_PATH = "IIS://localhost/W3SVC";
        internal const string SCHEMA_WEBSERVER = "IIsWebServer";
        internal const string SCHEMA_VIRTUAL_DIR = "IIsWebVirtualDir";
        internal const string SCHEMA_WEB_DIR = "IIsWebDirectory";
        internal const string NAME_ROOT_DIR = "ROOT";
        internal const string NAME_DEFAULT_IP = "127.0.0.1";
        internal const string NAME_DEFAULT_APP_ROOT = "/LM/W3SVC/1/ROOT";

        /// <summary>
        /// Written in hex into HttpExpires, so 86400 becomes the string "D, 0x15180".
        /// </summary>
        private static readonly int ExpiredInMinutes = 86400;


        /// <summary>
        /// Find IIS version that is running on machine.
        /// </summary>
        /// <returns>IIS version number</returns>
        public static IIS GetIISVersion()
        {
            if (_IISVersion != IIS.NotSpecified)
                return _IISVersion;

            // An empty machine name opens the local machine's hive.
            var hklm = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, "");
            RegistryKey regKey = null;

            string keyName = @"SOFTWARE\Microsoft\InetStp";
            regKey = hklm.OpenSubKey(keyName);
            // Any MajorVersion other than 5, 6, 7, 8 or 10 leaves the result NotSpecified, so every later
            // call reads the registry again; newer servers report IIS7 only through this switch.
            switch (regKey.GetValue("MajorVersion").ToString())
            {
                case "5":
                    _IISVersion = IIS.IIS5;
                    break;
                case "6":
                    _IISVersion = IIS.IIS6;
                    break;
                case "7":
                case "8":
                case "10":
                    _IISVersion = IIS.IIS7;
                    break;
            }
            return _IISVersion;
        }

        /// <summary>
        /// Returns exception occurred in last operation
        /// </summary>
        public static Exception LastException
        {
            get { return _lastEx; }
        }


        /// <summary>
        /// Tests whether Microsoft ADSI (Internet Information Services (IIS) services) is installed.
        /// </summary>
        /// <returns>True if IIS is installed</returns>
        public static bool CheckADSI()
        {
            try
            {
                // Any exception from the existence check is turned into false instead of being
                // propagated.
                return DirectoryEntry.Exists(IIS_PATH);
            }
            catch
            {
                return false;
            }
        }


        /// <summary>
        /// Returns list of Web sites on this machine
        /// with their reference in DirectoryEntry
        /// </summary>
        /// <returns>List of WebSites</returns>
        public static WebSiteInfoCollection GetWebSiteList()
        {
            var siteEntryList = new WebSiteInfoCollection();
            // Only silent mode aborts up front when ADSI is unreachable; interactive mode goes on
            // to the enumeration below.
            if (!CheckADSI() && SilentHelper.SilentMode)
                throw new InstallationAbortedException("Failed connect to IIS ADSI interface.");

            var root = new DirectoryEntry(IIS_PATH);
            IEnumerator myMembers = root.Children.GetEnumerator();
            while (myMembers.MoveNext())
            {
                var site = (DirectoryEntry)myMembers.Current;
                // Keeps only entries whose schema class is IIsWebServer, so other W3SVC children
                // are left out of the list.
                if (site.SchemaClassName == SCHEMA_WEBSERVER)
                {
                    siteEntryList.Add(new WebSiteInfo(site));
                }
            }
            return siteEntryList;
        }

        /// <summary>
        /// Returns reference to VirtualFolder/Webdir in DirectoryEntry
        /// </summary>
        /// <param name="webSiteNum">Site number; default Web site has 1</param>
        /// <param name="vdirName">Folder name to find</param>
        /// <returns>Virtual Folder</returns>
        public static VirtualDirectoryInfo GetVDir(int webSiteNum, string vdirName)
        {
            // The site list is rebuilt from ADSI on every call and then indexed by webSiteNum.
            WebSiteInfo site = (WebSiteInfo)GetWebSiteList()[webSiteNum];

            IEnumerator myMembers = site.DirectoryEntry.Children.GetEnumerator();
            // First pass: a direct child of the site whose name matches exactly, case-sensitively,
            // is returned at once, so a top-level match wins over any deeper one.
            while (myMembers.MoveNext())
            {
                var vdir = (DirectoryEntry)myMembers.Current;
                // Don't change order of these statements
                if ((vdir.SchemaClassName == SCHEMA_VIRTUAL_DIR || vdir.SchemaClassName == SCHEMA_WEB_DIR)
                    && vdir.Name == vdirName)
                {
                    return new VirtualDirectoryInfo(vdir, null, site);
                }
            }

            VirtualDirectoryInfo returnVDir = null;
            // Second pass restarts the enumeration and searches depth-first below each direct
            // virtual or web directory. It returns the first hit, or null when nothing matches
            // anywhere.
            myMembers.Reset();
            while (myMembers.MoveNext())
            {
                var vdir = (DirectoryEntry)myMembers.Current;
                // Don't change order of these statements
                if (vdir.SchemaClassName == SCHEMA_VIRTUAL_DIR || vdir.SchemaClassName == SCHEMA_WEB_DIR)
                {
                    returnVDir = processToFindVDir(vdir, vdirName, site);
                    if (returnVDir != null)
                    {
                        return returnVDir;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Depth-first search under parent. A child whose name is in ExpiredDirectoryNames is
        /// skipped along with its whole subtree, while every other child is descended into whatever
        /// its schema class. A match needs a KeyType property, a KeyType of IIsWebDirectory or a
        /// virtual-directory schema, and an exact name. For example, with vdirName "Reports" a
        /// child named "reports" does not match.
        /// </summary>
        private static VirtualDirectoryInfo processToFindVDir(DirectoryEntry parent, string vdirName, WebSiteInfo site)
        {
            IEnumerator myMembers = parent.Children.GetEnumerator();
            while (myMembers.MoveNext())
            {
                var vdir = (DirectoryEntry)myMembers.Current;
                bool isExpiredDir = false;
                foreach (string ExpiredDirectoryName in ExpiredDirectoryNames)
                    if (string.Equals(ExpiredDirectoryName, vdir.Name, StringComparison.InvariantCultureIgnoreCase))
                        isExpiredDir = true;

                if (isExpiredDir)
                    continue;

                if (vdir.SchemaClassName == SCHEMA_VIRTUAL_DIR || vdir.SchemaClassName == SCHEMA_WEB_DIR)
                {
                    PropertyValueCollection propVal = vdir.Properties["KeyType"];
                    if (propVal != null)
                    {
                        if ((string)propVal.Value == SCHEMA_WEB_DIR
                            || vdir.SchemaClassName == SCHEMA_VIRTUAL_DIR)
                        {
                            if (vdir.Name == vdirName)
                            {
                                return new VirtualDirectoryInfo(vdir, null, site);
                            }
                        }
                    }
                }
                VirtualDirectoryInfo returnVDir = processToFindVDir(vdir, vdirName, site);
                if (returnVDir != null)
                {
                    return returnVDir;
                }
            }
            return null;
        }


        /// <summary>
        /// Returns reference to "ROOT" VirtualFolder/WebDir in DirectoryEntry
        /// </summary>
        /// <param name="webSite">Web site</param>
        /// <returns>Root Virtual Folder</returns>
        public static VirtualDirectoryInfo GetRootVDir(WebSiteInfo webSite)
        {
            // Starts as an empty VirtualDirectoryInfo, which is what comes back when the site has
            // no ROOT entry.
            var vdir = new VirtualDirectoryInfo();
            IEnumerator myMembers = webSite.DirectoryEntry.Children.GetEnumerator();
            while (myMembers.MoveNext())
            {
                var vdirEntry = (DirectoryEntry)myMembers.Current;
                if (vdirEntry.SchemaClassName == SCHEMA_VIRTUAL_DIR || vdirEntry.SchemaClassName == SCHEMA_WEB_DIR)
                {
                    // ROOT is matched case-insensitively through ToUpper. In silent mode the root
                    // is returned at once without its child tree.
                    if (vdirEntry.Name.ToUpper() == NAME_ROOT_DIR)
                    {
                        vdir = new VirtualDirectoryInfo(vdirEntry, null, webSite);
                        if (SilentHelper.SilentMode) return vdir;
                    }
                    // Runs for every virtual or web directory at site level, not only ROOT. It
                    // appends each one's subtree to the current result and re-sorts by name after
                    // each addition.
                    vdir.Children.AddRange(processVDirChildren(vdirEntry, vdir, webSite));
                    vdir.Children.Sort(new VirtualDirectoryInfoComparer());
                }
            }
            return vdir;
        }



        /// <summary>
        /// Orders VirtualDirectoryInfo items by Name with the culture-sensitive string.CompareTo.
        /// Items of any other type make the casts throw InvalidCastException.
        /// </summary>
        internal class VirtualDirectoryInfoComparer : IComparer
        {
            public int Compare(object x, object y)
            {

                var vx = (VirtualDirectoryInfo)x;
                var vy = (VirtualDirectoryInfo)y;
                return vx.Name.CompareTo(vy.Name);
            }
        }


        /// <summary>
        /// Process children of VirtualDirectoryInfo object
        /// </summary>
        /// <param name="parent"></param>
        /// <param name="parentVDir"></param>
        /// <param name="site"></param>
        /// <returns></returns>
        private static VirtualDirectoryInfoCollection processVDirChildren(DirectoryEntry parent, VirtualDirectoryInfo parentVDir, WebSiteInfo site)
        {
            // Builds the in-memory tree below parent. Each qualifying child becomes a
            // VirtualDirectoryInfo linked to parentVDir and gets its own children filled
            // recursively before it is added. Unlike processToFindVDir, it descends only into
            // qualifying entries, so nothing under a skipped, keyless or non-directory entry is
            // included.
            IEnumerator myMembers = parent.Children.GetEnumerator();
            var foundVDirectories = new VirtualDirectoryInfoCollection();
            while (myMembers.MoveNext())
            {
                var vdir = (DirectoryEntry)myMembers.Current;
                if (vdir.SchemaClassName == SCHEMA_VIRTUAL_DIR || vdir.SchemaClassName == SCHEMA_WEB_DIR)
                {
                    bool isExpiredDir = false;
                    foreach (string ExpiredDirectoryName in ExpiredDirectoryNames)
                        if (string.Equals(ExpiredDirectoryName, vdir.Name, StringComparison.InvariantCultureIgnoreCase))
                            isExpiredDir = true;

                    if (isExpiredDir)
                        continue;

                    PropertyValueCollection propVal = vdir.Properties["KeyType"];
                    if (propVal != null)
                    {
                        // A web directory counts only when its KeyType is IIsWebDirectory, while a
                        // virtual directory counts whenever the KeyType property exists.
                        if ((string)propVal.Value == SCHEMA_WEB_DIR
                            || vdir.SchemaClassName == SCHEMA_VIRTUAL_DIR)
                        {
                            var foundVDir = new VirtualDirectoryInfo(vdir, parentVDir, site);
                            foundVDir.Children.AddRange(processVDirChildren(vdir, foundVDir, site));
                            foundVDirectories.Add(foundVDir);
                        }
                    }
                }
            }
            return foundVDirectories;
        }


        /// <summary>
        /// Returns reference to VirtualFolder/Webdir in DirectoryEntry
        /// </summary>
        /// <param name="name">Name for new VirtualFolder/Webdir</param>
        /// <param name="path">Full física path to folder; already existent</param>
        /// <param name="createApp">Creates a IIS application on folder</param>
        /// <param name="parent">Reference to parent VirtualFolder</param>
        /// <param name="existingAppPoolName">Specify name on an existing AppPool</param>
        /// <param name="authenticationFlags">Specific configuration for VirtualFolder</param>
        /// <returns>Virtual Folder</returns>
        public static VirtualDirectoryInfo CreateVDir(string name, string path, Boolean createApp, VirtualDirectoryInfo parent, string existingAppPoolName, int authenticationFlags)
        {
            // Everything below runs inside one catch-all. In silent mode a failure is rethrown as
            // InstallationAbortedException; otherwise it is traced, shown in a message box, stored
            // in LastException, and null is returned. Steps run in order: create or reuse the
            // entry, set Path and the default document, commit, set up the application and its
            // pool, set access flags, commit, link into the parent tree, register ASP.NET, then
            // set expirations.
            try
            {
                // A null or empty name means the parent's own entry is configured instead of a new
                // child being added.
                bool useDefaultRoot = string.IsNullOrEmpty(name);
                AspNetConfig.AddAccess(path, true);

                VirtualDirectoryInfo newVDir = null;
                DirectoryEntry newVDirEntry = null;

                if (!useDefaultRoot)
                {
                    try
                    {
                        // If the add or its commit throws, the catch below looks for an existing
                        // child with the same name to reuse.
                        newVDirEntry = parent.DirectoryEntry.Children.Add(name, SCHEMA_VIRTUAL_DIR);
                        newVDirEntry.CommitChanges();
                    }
                    catch (Exception ex)
                    {
                        Trace.WriteLine(ex.ToString(), "CreateVDir");
                        try
                        {
                            // ReportError throws in native silent mode, which can end the recovery
                            // early; otherwise these checks only show a message before the search
                            // goes on.
                            if (parent == null)
                                ReportError("parent=null");
                            else if (parent.DirectoryEntry == null)
                                ReportError("parent.de=null");
                            else
                                if (parent.DirectoryEntry.Children == null)
                                    ReportError("parent.de.children=null");

                            IEnumerator myMembers = parent.DirectoryEntry.Children.GetEnumerator();
                            while (myMembers.MoveNext())
                            {
                                var vdirEntry = (DirectoryEntry)myMembers.Current;
                                // An existing web directory is reused as is. An existing virtual
                                // directory is reused with createApp forced off, so no second
                                // application is created on it.
                                if (vdirEntry.SchemaClassName == SCHEMA_WEB_DIR && vdirEntry.Name == name)
                                {
                                    newVDirEntry = vdirEntry;
                                    break;
                                }
                                else if (vdirEntry.SchemaClassName == SCHEMA_VIRTUAL_DIR && vdirEntry.Name == name)
                                {
                                    newVDirEntry = vdirEntry;
                                    createApp = false;
                                    break;
                                }
                            }
                            if (newVDirEntry == null)
                            {
                                _lastEx = new Exception("vdirEntry = null");
                                ReportError("vdirEntry = null");
                                return null;
                            }
                        }
                        catch (Exception ex2)
                        {
                            Trace.WriteLine(ex2.ToString(), "CreateVDir");
                            ReportError(ex2.ToString());
                            _lastEx = ex2;
                            return null;
                        }
                    }
                }
                else
                {
                    if (parent == null)
                        ReportError("parent=null");
                    else
                        newVDirEntry = parent.DirectoryEntry;
                }

                newVDirEntry.Properties["Path"].Value = path;


                if (!SilentHelper.SilentMode)
                {
                    const string defaultdocname = "default.aspx";
                    // Add default document (if not exists)
                    string defaultdoc = String.Empty;
                    // default.aspx is appended only when DefaultDoc already has a value that does
                    // not contain it (case-sensitive), e.g. "Default.htm" becomes "Default.htm
                    // ,default.aspx". An empty DefaultDoc is left untouched.
                    if (newVDirEntry.Properties["DefaultDoc"].Value != null)
                    {
                        defaultdoc = Convert.ToString(newVDirEntry.Properties["DefaultDoc"].Value);
                        if (!defaultdoc.Contains(defaultdocname))
                        {
                            defaultdoc += " ," + defaultdocname;
                            newVDirEntry.Properties["DefaultDoc"].Value = defaultdoc;
                        }
                    }
                }

                // Saves Path and DefaultDoc before any application or pool work, which may throw.
                newVDirEntry.CommitChanges();

                // In silent mode without a new application, the pool already assigned to the entry
                // is switched to v4.0 when needed. AppPoolEnableVer40 skips its own commit in
                // silent mode, hence the explicit commit here.
                if (SilentHelper.SilentMode && !createApp)
                {
                    string appPoolName = Convert.ToString(newVDirEntry.Properties["AppPoolId"].Value);
                    var appPool = FindAppPool(appPoolName);
                    if (appPool != null && (string)appPool.Properties["managedRuntimeVersion"].Value != "v4.0")
                    {
                        AppPoolEnableVer40(appPool);
                        appPool.CommitChanges();
                    }
                }

                if (createApp)
                {
                    if (SilentHelper.SilentMode)
                    {
                        Installer.Trace("Before create apppool");
                        var appPoolName = SilentHelper.Alias;
                        // Silent mode names the new pool after SilentHelper.Alias and copies its
                        // settings from the pool named by SilentHelper.AppPool before attaching
                        // the application.
                        CreateAppPool(appPoolName, SilentHelper.AppPool);
                        object[] par = { 2, appPoolName, true };
                        newVDirEntry.Invoke("AppCreate3", par);
                        Installer.Trace("After create apppool");
                    }
                    else
                    {
                        if (!string.IsNullOrEmpty(existingAppPoolName))
                        {
                            var appPool = FindAppPool(existingAppPoolName);
                            // On IIS7 a pool that is not on v4.0 is handled in one of two ways. If
                            // GetAppPoolVer40Name returns a new name, the pool is cloned under it;
                            // if it returns the original name because no root-level application
                            // uses that pool, the pool is converted in place.
                            if (GetIISVersion() == IIS.IIS7 && (string)appPool.Properties["managedRuntimeVersion"].Value != "v4.0")
                            {
                                string newAppPoolVer40NameName = GetAppPoolVer40Name(existingAppPoolName);
                                if (newAppPoolVer40NameName != existingAppPoolName)
                                {
                                    CreateAppPool(newAppPoolVer40NameName, existingAppPoolName);
                                    existingAppPoolName = newAppPoolVer40NameName;
                                }
                                else
                                    AppPoolEnableVer40(appPool);

                            }

                            var par = new Object[] { 2, existingAppPoolName, true };
                            newVDirEntry.Invoke("AppCreate3", par);
                        }
                        else
                        {
                            // With no pool chosen, the application goes on a pool named "ZalteRex"
                            // for the default root, or named after the directory otherwise. That
                            // pool, if found, is then set to 32-bit and v4.0, and each helper
                            // commits its own change in interactive mode.
                            string eprojectsApplicationPool = useDefaultRoot ? "ZalteRex" : newVDirEntry.Name;
                            object[] par = { 2, eprojectsApplicationPool, true };
                            newVDirEntry.Invoke("AppCreate3", par);
                            var appPool = FindAppPool(eprojectsApplicationPool);
                            AppPoolEnable32Bit(appPool);
                            AppPoolEnableVer40(appPool);
                        }
                    }

                    if(!SilentHelper.SilentMode)
                        newVDirEntry.Invoke("Put", new object[] { "AppFriendlyName", "EP" });
                }

                if (!SilentHelper.SilentMode)
                {

                    newVDirEntry.Properties["AccessExecute"][0] = true;
                    newVDirEntry.Properties["AccessScript"][0] = true;
                    // Int32.MaxValue leaves AuthFlags as they are; any other value replaces them.
                    if (authenticationFlags != Int32.MaxValue)
                        newVDirEntry.Properties["AuthFlags"][0] = authenticationFlags;
                    newVDirEntry.Properties["ContentIndexed"][0] = false;
                }

                newVDirEntry.CommitChanges();


                // Adds the result to parent.Children, so the caller's in-memory tree includes it
                // without reading ADSI again.
                newVDir = new VirtualDirectoryInfo(newVDirEntry, parent, parent.WebSite);
                parent.Children.Add(newVDir);
                parent.DirectoryEntry.CommitChanges();


                //Mapping aspnet ver
                if (!SilentHelper.SilentMode)
                {

                    string tool = Path.Combine(GetFrameworkPath(), "aspnet_regiis.exe");
                    // Registration runs only when the tool exists in the v4.0 folder given by
                    // GetFrameworkPath.
                    if (File.Exists(tool))
                    {
                        string adsPath = newVDir.DirectoryEntry.Path;

                        // Need only W3SVC/1/Root ... part
                        adsPath = adsPath.Substring(adsPath.IndexOf("W3SVC"));

                        // The process is started without waiting for it, so registration may still
                        // be running when CreateVDir returns.
                        Process.Start(new ProcessStartInfo
                                          {
                                              FileName = tool,
                                              Arguments = " -sn \"" + adsPath + "\"",
                                              CreateNoWindow = true,
                                              WindowStyle = ProcessWindowStyle.Hidden
                                          });
                    }
                }

                // Called after every successful create, but RecursiveSetExpiration does nothing on
                // IIS7 or in silent mode.
                RecursiveSetExpiration(newVDir.DirectoryEntry);
                return newVDir;
            }
            catch (Exception ex)
            {
                if (SilentHelper.SilentMode)
                    throw new InstallationAbortedException(ex.ToString());

                Trace.WriteLine(ex.ToString(), "CreateVDir");
                MessageBox.Show(ex.ToString());
                _lastEx = ex;
                return null;
            }
        }

        /// <summary>
        /// Collects the AppPoolId of each direct child of every site's ROOT, then appends 2, 3 and
        /// so on until the name is unused. For example, with "Pool" and "Pool2" taken, "Pool"
        /// yields "Pool3". An unused name comes back unchanged. In silent mode GetRootVDir supplies
        /// no children, so the list stays empty.
        /// </summary>
        private static string GetAppPoolVer40Name(string existingAppPoolName)
        {
            var allAppPools = new List<string>();
            WebSiteInfoCollection webSites = GetWebSiteList();
            foreach (WebSiteInfo webSite in webSites.Values)
            {
                VirtualDirectoryInfo vdir = GetRootVDir(webSite);
                foreach (VirtualDirectoryInfo vChild in vdir.Children)
                {
                    var appPoolName = Convert.ToString(vChild.DirectoryEntry.Properties["AppPoolId"].Value);
                    if (!allAppPools.Contains(appPoolName))
                        allAppPools.Add(appPoolName);
                }
            }
            var newAppPoolName = existingAppPoolName;
            int k = 2;
            while (allAppPools.Contains(newAppPoolName))
            {
                newAppPoolName = existingAppPoolName + k.ToString();
                k++;
            }
            return newAppPoolName;
        }

        /// <summary>
        /// Children.Find throws when the pool is missing; the exception is swallowed and null is
        /// returned instead.
        /// </summary>
        private static DirectoryEntry FindAppPool(string appPoolName)
        {

            var appPools = new DirectoryEntry("IIS://localhost/W3SVC/AppPools");
            try
            {
                return appPools.Children.Find(appPoolName, "IISApplicationPool");
            }
            catch
            {
            }
            return null;
        }

        /// <summary>
        /// Sets Enable32BitAppOnWin64 only on IIS7. It commits only in interactive mode and leaves
        /// the commit to callers in silent mode, as CreateAppPool does.
        /// </summary>
        private static void AppPoolEnable32Bit(DirectoryEntry appPool)
        {
            if (appPool == null)
                return;

            if (GetIISVersion() == IISHelper.IIS.IIS7)
                appPool.InvokeSet("Enable32BitAppOnWin64", new object[] { true });

            if (!SilentHelper.SilentMode)
                appPool.CommitChanges();
        }

        /// <summary>
        /// Sets runtime v4.0 and ManagedPipelineMode 0 only on IIS7, and follows the same commit
        /// rule as AppPoolEnable32Bit.
        /// </summary>
        private static void AppPoolEnableVer40(DirectoryEntry appPool)
        {
            if (appPool == null)
                return;

            if (GetIISVersion() != IIS.IIS7)
                return;

            appPool.Properties["managedRuntimeVersion"].Value = "v4.0";
            appPool.InvokeSet("ManagedPipelineMode", new object[] { 0 });

            if (!SilentHelper.SilentMode)
                appPool.CommitChanges();
        }

        /// <summary>
        /// Finds or adds the named pool, so an existing pool is reused and overwritten with the
        /// reference values. It copies each property the target also has from the reference pool,
        /// skipping any that fail with COMException, then applies the 32-bit and v4.0 settings and
        /// commits once. A missing reference pool makes Find throw to the caller.
        /// </summary>
        private static void CreateAppPool(string appPoolName, string referencePoolName)
        {

            DirectoryEntry appPool;
            var appPools = new DirectoryEntry("IIS://localhost/W3SVC/AppPools");
            try
            {
                appPool = appPools.Children.Find(appPoolName, "IISApplicationPool");
            }
            catch
            {
                appPool = appPools.Children.Add(appPoolName, "IIsApplicationPool");
            }

            if (appPool == null)
                appPool = appPools.Children.Add(appPoolName, "IIsApplicationPool");

            var refAppPool = appPools.Children.Find(referencePoolName, "IISApplicationPool");
            foreach (PropertyValueCollection prop in refAppPool.Properties)
            {
                try
                {
                    if (appPool.Properties.Contains(prop.PropertyName))
                    {
                        PropertyValueCollection currentProperty = appPool.Properties[prop.PropertyName];
                        currentProperty.Value = prop.Value;
                    }
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                }
            }

            AppPoolEnable32Bit(appPool);
            AppPoolEnableVer40(appPool);
            appPool.CommitChanges();
        }

        /// <summary>
        /// Removes reference to VirtualFolder/Webdir in DirectoryEntry
        /// </summary>
        /// <param name="vdir">Virtual Folder</param>
        public static void RemoveVDir(VirtualDirectoryInfo vdir)
        {
            object isApp = vdir.DirectoryEntry.Properties["AccessExecute"].Value;
            // DeleteTree removes the entry together with every entry below it.
            vdir.DirectoryEntry.DeleteTree();
        }

        /// <summary>
        /// Only touches direct children. For each expired name it finds the web directory or adds
        /// and commits one, then sets HttpExpires. Errors while setting the value are ignored, so
        /// one failing directory does not stop the rest.
        /// </summary>
        private static void RecursiveSetExpiration(DirectoryEntry directoryEntry)
        {
            if (GetIISVersion() == IIS.IIS7 || SilentHelper.SilentMode)
                return;

            string tmpDirName;

            foreach (string ExpiredDirectoryName in ExpiredDirectoryNames)
            {
                DirectoryEntry tmpDir = null;
                try
                {
                    tmpDir = directoryEntry.Children.Find(ExpiredDirectoryName, SCHEMA_WEB_DIR);
                }
                catch
                {
                    tmpDir = directoryEntry.Children.Add(ExpiredDirectoryName, SCHEMA_WEB_DIR);
                    directoryEntry.CommitChanges();
                }
                try
                {
                    tmpDirName = string.Format("D, 0x{0}", ExpiredInMinutes.ToString("X"));

                    tmpDir.Properties["HttpExpires"].Value = tmpDirName;
                    tmpDir.CommitChanges();
                }
                catch { }
            }
        }

        /// <summary>
        /// Debug aid that mirrors the whole W3SVC metabase into an expanded WinForms tree. Each
        /// entry becomes a node labelled with its schema and name, holding a Properties node of
        /// values plus nodes for its child entries.
        /// </summary>
        public static TreeNode debugGetFullSchemaTreeNode()
        {
            var root = new TreeNode("IIS");

            var iisEntry = new DirectoryEntry(IIS_PATH);
            DirectoryEntries myMembers = iisEntry.Children;
            IEnumerator myMembersEnumerator = myMembers.GetEnumerator();
            while (myMembersEnumerator.MoveNext())
            {
                var entry = (DirectoryEntry)myMembersEnumerator.Current;
                var newNode = new TreeNode(String.Format("Schema {0}, Name {1}", entry.SchemaClassName, entry.Name));

                processProperties(entry, ref newNode);
                recursiveProcessChildren(entry, ref newNode);

                root.Nodes.Add(newNode);
            }
            root.ExpandAll();
            return root;
        }

        /// <summary>
        /// The Properties node is added only after all properties are read, so an error discards
        /// the partial node and the entry simply has none.
        /// </summary>
        private static void processProperties(DirectoryEntry entry, ref TreeNode node)
        {
            try
            {

                System.DirectoryServices.PropertyCollection props = entry.Properties;
                IEnumerator propertiesEnumerator = props.PropertyNames.GetEnumerator();

                var pNode = new TreeNode("Properties");
                while (propertiesEnumerator.MoveNext())
                {
                    string pName = (string)propertiesEnumerator.Current;

                    PropertyValueCollection pValue = props[pName];
                    var ppNode = new TreeNode(pName);

                    foreach (object o in pValue)
                    {
                        ppNode.Nodes.Add(String.Format("value={0}", o));
                    }

                    pNode.Nodes.Add(ppNode);
                }

                node.Nodes.Add(pNode);
            }
            catch {}

        }

        private static void recursiveProcessChildren(DirectoryEntry entry, ref TreeNode parent)
        {

            DirectoryEntries myMembers = entry.Children;
            IEnumerator myMembersEnumerator = myMembers.GetEnumerator();
            while (myMembersEnumerator.MoveNext())
            {
                var subEntry = (DirectoryEntry)myMembersEnumerator.Current;
                var newNode = new TreeNode(String.Format("Schema {0}, Name {1}", subEntry.SchemaClassName, subEntry.Name));
                processProperties(subEntry, ref newNode);
                recursiveProcessChildren(subEntry, ref newNode);
                newNode.ExpandAll();
                parent.Nodes.Add(newNode);

            }

        }

        /// <summary>
        /// In native silent mode the error aborts the installation by throwing; otherwise it is
        /// shown in a message box and the caller continues.
        /// </summary>
        private static void ReportError(string message)
        {
            if (NativeSilentHelper.NativeSilentMode)
                throw new InstallationAbortedException(message);
            else
                MessageBox.Show(message);
        }

        /// <summary>
        /// Returns null when the .NET Framework key is missing. Otherwise it replaces Framework64
        /// with Framework in InstallRoot and appends the v4.0.30319 folder, e.g. "...\Framework64\"
        /// gives "...\Framework\v4.0.30319".
        /// </summary>
        public static string GetFrameworkPath()
        {
            var hklm = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, "");
            RegistryKey regKey = null;

            string keyName = @"SOFTWARE\Microsoft\.NETFramework\";
            regKey = hklm.OpenSubKey(keyName);

            if (regKey == null) return null;

            return Path.Combine(regKey.GetValue("InstallRoot").ToString().Replace("Framework64", "Framework"), "v4.0.30319");
        }

    }
}

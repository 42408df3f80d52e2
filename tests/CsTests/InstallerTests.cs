/*
 * Exercises the silent installer from end to end. Each test builds or copies a package zip, runs
 * one install mode, and then checks the return code, the unpacked files and config, the database
 * or the served site. Runs that change static configuration of the web application happen in a
 * throwaway AppDomain made by Isolated. Isolated passes the folder, connection string and install
 * type in as domain data and reads back a single result string. Each test makes its names unique
 * with a fresh GUID and removes its folder, package and database in a finally block.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;
using ICSharpCode.SharpZipLib.Zip;
using Xunit;
using ZalteRex.DWizard;
using ZalteRex.DWizard.Helpers;
using ZalteRex.Licensing;

namespace CsTests
{
    // The installer keeps its settings in static fields, so these tests run one after another (and not
    // beside the wizard's); the installs that set Solvetix.Core.Configuration run in their own AppDomain.
    [Collection("Installer statics")]
    public class InstallerTests
    {
        // The runner shadow-copies assemblies; the installer looks for the package beside its own.
        static readonly string Zip = Path.Combine(Path.GetDirectoryName(typeof(App).Assembly.Location), "ZalteRex.zip");
        /// <summary>
        /// Base directory of the test domain, which is also the base directory of every domain
        /// Isolated creates, since they copy its setup.
        /// </summary>
        static readonly string Bin = AppDomain.CurrentDomain.BaseDirectory;
        /// <summary>
        /// Package path for installs run inside Isolated; with shadow copying off there, the
        /// installer's assembly loads from Bin, so it looks here rather than at Zip.
        /// </summary>
        static readonly string IsolatedZip = Path.Combine(Bin, "ZalteRex.zip");
        /// <summary>
        /// Five levels above the base directory. For example, a base directory of
        /// repo/tests/CsTests/bin/Debug/net48 resolves to repo.
        /// </summary>
        static readonly string Repo = Path.GetFullPath(Path.Combine(Bin, "..", "..", "..", "..", ".."));
        /// <summary>
        /// {0} takes the database name; the trailing semicolon lets callers append keywords such as
        /// Pooling=false directly.
        /// </summary>
        static readonly string Conn = "server=127.0.0.1,14330;Trusted_Connection=false;database={0};uid=sa;pwd=x;";

        /// <summary>
        /// Runs body in a new AppDomain and returns the string it stored under "result", or null if
        /// it stored none. The domain is unloaded even when body throws, so static settings made
        /// inside never reach later tests.
        /// </summary>
        static string Isolated(CrossAppDomainDelegate body, string root, string conn, string type = "Clean")
        {
            var setup = AppDomain.CurrentDomain.SetupInformation;
            // Assemblies load from the base directory itself, so the installer finds IsolatedZip
            // beside them.
            setup.ShadowCopyFiles = "false";
            // A GUID in the name keeps domains from different calls distinct.
            var d = AppDomain.CreateDomain("inst" + Guid.NewGuid().ToString("N"), null, setup);
            try
            {
                d.SetData("root", root);
                d.SetData("conn", conn);
                d.SetData("type", type);
                // The bodies passed here are static methods, so the delegate has no instance to
                // marshal into the other domain.
                d.DoCallBack(body);
                return (string)d.GetData("result");
            }
            finally { AppDomain.Unload(d); }
        }

        // The web application runs only with a licence: an initial trial, made as setup makes it.
        static void WriteLicence(string root)
        {
            // Create runs before any field is set; SignLicense comes only after every field is
            // filled in, and SaveLicense comes last.
            var lf = new LicFile();
            lf.Create();
            lf.Serial = SerialNo.Generate(SerialNo.SerialTypeEnum.InitialTrial);
            lf.InstallationDate = DateTime.Today;
            lf.Person = "Test"; lf.Company = "Test Co"; lf.Email = "test@example.com"; lf.MaxUsersCount = "5";
            // The licence file is written inside root, where the installed web application finds
            // it.
            lf.LicenseLocation = Path.Combine(root, "EasyLicense.config");
            lf.SignLicense();
            lf.SaveLicense();
        }

        /// <summary>
        /// Writes a minimal package holding only the given web.config and one query file, which is
        /// enough for the installer to unpack.
        /// </summary>
        static void MakeZip(string zip, string webConfig)
        {
            using (var z = ZipFile.Create(zip))
            {
                // SharpZipLib adds entries only between BeginUpdate and CommitUpdate; the zip file
                // on disk is written at commit.
                z.BeginUpdate();
                z.Add(new StringSource(webConfig), "web.config");
                // queries/x.xml is what WebAppOnlyInstall checks for to prove the package was
                // unpacked into the root.
                z.Add(new StringSource("x"), "queries/x.xml");
                z.CommitUpdate();
            }
        }

        [Fact]
        public void MissingPackageEndsWithOneAndLogLine()
        {
            // File.Delete does nothing when the file is absent, so this holds whether or not an
            // earlier test left a package or log behind.
            File.Delete(Zip);
            File.Delete("EPSilentInstall.log");
            // With no package beside the installer's assembly, the install stops before touching a
            // database and returns 1.
            int rc = App.InstallInSilentModeDatabaseOnly(new Dictionary<string, object> { { "DBInstallType", "Clean" } });
            Assert.Equal(1, rc);
            Assert.Contains("No ZalteRex.zip file in installer dir", File.ReadAllText("EPSilentInstall.log"));
        }

        [Fact]
        public void ParameterCheckRefusesMissingParameter()
        {
            // Only RootDir is given, and the check reports Alias as the missing parameter.
            var ex = Assert.Throws<InvalidOperationException>(() =>
                App.InstallInSilentModeWebAppOnly(new Dictionary<string, object> { { "RootDir", "/tmp/x" } }));
            Assert.Equal("Parameter Alias not found.", ex.Message);
        }

        [Fact]
        public void ConnectionStringKeepsAPasswordWithSemicolonAndEquals()
        {
            var options = new ZalteRex.DWizard.Helpers.Database.SqlServerOptions { Instance = "127.0.0.1,14330", Database = "ep", UserName = "sa", Password = "a;b=c" };
            // Parsing the built string back through SqlConnectionStringBuilder proves the password
            // was quoted. Unquoted, ';' would end the value and 'b=c' would be read as a separate
            // keyword.
            var built = new System.Data.SqlClient.SqlConnectionStringBuilder(options.BuildConnectionString());
            // Joining password and catalog with '|' lets a single assertion cover both values.
            Assert.Equal("a;b=c|ep", built.Password + "|" + built.InitialCatalog);
        }

        /// <summary>
        /// Runs inside Isolated. It returns "rc|first|second", where first and second are the
        /// results of authenticating with the right password and with a wrong one.
        /// </summary>
        static void InstallDatabaseAndSignIn()
        {
            // A database-only install sets up the database of a web application already in RootDir.
            SilentHelper.RootDir = (string)AppDomain.CurrentDomain.GetData("root");
            // The DatabaseOnly entry point receives only the install type and connection string;
            // the folder comes from the static RootDir set just above.
            int rc = App.InstallInSilentModeDatabaseOnly(new Dictionary<string, object> {
                { "DBInstallType", "Clean" }, { "DBConnectionString", (string)AppDomain.CurrentDomain.GetData("conn") } });
            // The web application's query files, as its ZalteRexConfig section names them.
            ZalteRex.Common.Configuration.CommandFolder = Path.Combine(Repo, "ZalteRexWebGUI", "queries");
            var users = ZalteRex.BusinessLogic.Operations.UserService.Instance;
            // A failed authentication adds nothing between the separators, so the test expects
            // "0|Administrator|".
            AppDomain.CurrentDomain.SetData("result", rc + "|" + users.Authenticate("Administrator", ZalteRex.Web.Security.TTSecurity.Encrypt("admin"))
                + "|" + users.Authenticate("Administrator", ZalteRex.Web.Security.TTSecurity.Encrypt("x")));
        }

        [Fact]
        public void DatabaseOnlyInstallCreatesDatabaseTheAdministratorSignsInto()
        {
            // For example, "ep_inst_" followed by the first 8 hex digits of a GUID gives a name
            // such as ep_inst_3f9a0c1d.
            string db = "ep_inst_" + Guid.NewGuid().ToString("N").Substring(0, 8);
            string root = Path.Combine(Path.GetTempPath(), "ep_root_" + Guid.NewGuid().ToString("N"));
            // Only these three assemblies are copied into the fake web root's bin folder.
            Directory.CreateDirectory(Path.Combine(root, "bin"));
            foreach (string f in new[] { "ZalteRex.DataFacade.SqlProvider.dll", "ZalteRex.BusinessLogic.Entities.dll", "ZalteRex.DataFacade.dll" })
                File.Copy(Path.Combine(Bin, f), Path.Combine(root, "bin", f));
            WriteLicence(root);
            // The installer returns 1 when no package is present, so a package with an empty
            // configuration is supplied even though only the database is installed.
            MakeZip(IsolatedZip, "<configuration />");
            try
            {
                // string.Format puts the new database name into Conn, so the install creates that
                // database.
                Assert.Equal("0|Administrator|", Isolated(InstallDatabaseAndSignIn, root, string.Format(Conn, db)));
            }
            finally
            {
                File.Delete(IsolatedZip);
                Directory.Delete(root, true);
                // The cleanup connection goes to master, since a database cannot be dropped while
                // connected to it. Pooling=false keeps this connection from lingering in a pool.
                using (var c = new System.Data.SqlClient.SqlConnection(string.Format(Conn, "master") + "Pooling=false"))
                { c.Open(); new System.Data.SqlClient.SqlCommand("DROP DATABASE IF EXISTS [" + db + "]", c).ExecuteNonQuery(); }
            }
        }

        /// <summary>
        /// Runs inside Isolated. It feeds the installed web.config to both section handlers and
        /// returns "connection string|provider type name|upload mode".
        /// </summary>
        static void ReadSections()
        {
            // The web application reads its sections during a request, whose folder WebFileHelper maps.
            string root = (string)AppDomain.CurrentDomain.GetData("root");
            // .appPath and .appVPath are the domain keys HttpRuntime reads for the application's
            // physical and virtual root, so the fake request maps to root.
            AppDomain.CurrentDomain.SetData(".appPath", root + Path.DirectorySeparatorChar);
            AppDomain.CurrentDomain.SetData(".appVPath", "/");
            // A HttpContext around a SimpleWorkerRequest gives the handlers the current request
            // they expect; its output goes to TextWriter.Null.
            System.Web.HttpContext.Current = new System.Web.HttpContext(new System.Web.Hosting.SimpleWorkerRequest("Default.aspx", "", TextWriter.Null));
            var doc = new System.Xml.XmlDocument();
            doc.Load(Path.Combine(root, "web.config"));
            // The Solvetix section is handled before the ZalteRex section, matching the order of
            // the two Create calls here.
            new Solvetix.Core.SolvetixConfigSectionHanlder().Create(null, null, doc.SelectSingleNode("/configuration/SolvetixConfig"));
            new ZalteRex.Common.EPConfigSectionHandler().Create(null, null, doc.SelectSingleNode("/configuration/ZalteRexConfig"));
            AppDomain.CurrentDomain.SetData("result", string.Join("|", Solvetix.Core.Configuration.ConnectionString,
                Solvetix.Core.Configuration.Provider.GetType().Name, ZalteRex.Common.Configuration.UploadMode));
        }

        [Fact]
        public void WebAppOnlyInstallUnpacksAndWritesConfigTheWebApplicationReads()
        {
            // The web-app-only install runs in the test domain, so its package goes to Zip beside
            // the runner's copy of the installer.
            string root = Path.Combine(Path.GetTempPath(), "ep_web_" + Guid.NewGuid().ToString("N"));
            string conn = string.Format(Conn, "ZalteRex");
            // The repository's web.config has its own connection string replaced with
            // "server=old". The connection string read back at the end can therefore only have
            // been written by the installer.
            MakeZip(Zip, File.ReadAllText(Path.Combine(Repo, "ZalteRexWebGUI", "web.config")).Replace(conn, "server=old"));
            try
            {
                // AttachmentSaveMode Database is expected to come back as upload mode "db" from
                // ReadSections.
                int rc = App.InstallInSilentModeWebAppOnly(new Dictionary<string, object> {
                    { "RootDir", root }, { "Alias", "ep" }, { "AppRoot", "http://127.0.0.1/ep" }, { "TrialLicense", false },
                    { "DBConnectionString", conn }, { "AttachmentSaveMode", RenmeVio.ZalteRex.Service.Enums.AttachmentSaveModeID.Database } });
                Assert.Equal(0, rc);
                Assert.True(File.Exists(Path.Combine(root, "queries", "x.xml")));
                // With TrialLicense false the installer writes no licence, so the test writes one
                // itself before reading the sections.
                Assert.False(File.Exists(Path.Combine(root, "EasyLicense.config")));
                WriteLicence(root);
                // conn is null because ReadSections needs only the folder.
                Assert.Equal(conn + "|SQLDataProvider|db", Isolated(ReadSections, root, null));
            }
            finally { File.Delete(Zip); if (Directory.Exists(root)) Directory.Delete(root, true); }
        }

        /// <summary>
        /// Runs inside Isolated. It performs a full silent install with the domain's type, root and
        /// connection string and returns the installer's return code as text.
        /// </summary>
        static void InstallAll()
        {
            AppDomain.CurrentDomain.SetData("result", App.InstallInSilentMode(new Dictionary<string, object> {
                { "DBInstallType", AppDomain.CurrentDomain.GetData("type") }, { "RootDir", AppDomain.CurrentDomain.GetData("root") }, { "Alias", "ep" },
                { "AppRoot", "http://127.0.0.1:18087/" }, { "TrialLicense", false }, { "DBConnectionString", AppDomain.CurrentDomain.GetData("conn") },
                { "AttachmentSaveMode", RenmeVio.ZalteRex.Service.Enums.AttachmentSaveModeID.Database } }).ToString());
        }

        // A whole silent install (database install type) into a new folder and database; installed gets the folder and
        // the connection string, then scripts/start.sh serves the folder on the port and served gets the site's address.
        // Site, folder and database are taken down afterwards.
        static void WholeInstall(string type, int port, Action<string, string> installed, Action<string> served)
        {
            // The lowercased install type appears in both the database name and the folder name.
            // For example, a Demo run gives names starting with ep_demo_.
            string db = "ep_" + type.ToLower() + "_" + Guid.NewGuid().ToString("N").Substring(0, 8);
            string root = Path.Combine(Path.GetTempPath(), "ep_" + type.ToLower() + "_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(root);
            WriteLicence(root);
            // The package the installer's build makes from the web root.
            File.Copy(Path.Combine(Repo, "ZalteRexDWizard", "src", "bin", "Debug", "net48", "ZalteRex.zip"), IsolatedZip, true);
            try
            {
                // "0" is the return code of a successful full install, turned into text by
                // InstallAll.
                Assert.Equal("0", Isolated(InstallAll, root, string.Format(Conn, db), type));
                // installed runs before the start script, so any web.config edits it makes are in
                // place when the site starts.
                installed(root, string.Format(Conn, db));
                var psi = new System.Diagnostics.ProcessStartInfo("bash", Path.Combine(Repo, "scripts", "start.sh")) { UseShellExecute = false, RedirectStandardOutput = true };
                // Name and value pairs that the loop below copies into the environment. For
                // example, port 18087 gives WEBPORT 18087 and FCGIPORT 19087.
                string[] env = { "WEBROOT", root, "WEBPORT", port.ToString(), "FCGIPORT", (port + 1000).ToString(), "DBNAME", db, "NOBUILD", "1" };
                for (int i = 0; i < env.Length; i += 2) psi.EnvironmentVariables[env[i]] = env[i + 1];
                // Standard output is read to the end before WaitForExit. Otherwise a full
                // redirected buffer could block the script and the wait would never return.
                using (var p = System.Diagnostics.Process.Start(psi)) { p.StandardOutput.ReadToEnd(); p.WaitForExit(); Assert.Equal(0, p.ExitCode); }
                served("http://127.0.0.1:" + port + "/");
            }
            finally
            {
                // The script leaves pid files under a folder named for the port; each process
                // found there is killed so the ports are free for later runs.
                foreach (string name in new[] { "fcgi.pid", "nginx.pid" })
                {
                    // Reaching this path depends on the script having used the same port to name
                    // its folder.
                    string pid = "/tmp/zalterex-" + port + "/" + name;
                    if (File.Exists(pid)) System.Diagnostics.Process.Start("kill", File.ReadAllText(pid).Trim()).WaitForExit();
                }
                File.Delete(IsolatedZip);
                Directory.Delete(root, true);
                using (var c = new System.Data.SqlClient.SqlConnection(string.Format(Conn, "master") + "Pooling=false"))
                { c.Open(); new System.Data.SqlClient.SqlCommand("DROP DATABASE IF EXISTS [" + db + "]", c).ExecuteNonQuery(); }
            }
        }

        [Fact]
        public void WholeInstallServesTheLoginPage()
        {
            // Runs a Clean install on port 18087 and checks that web.config holds exactly one
            // machineKey element.
            WholeInstall("Clean", 18087,
                (root, conn) => Assert.Single(Regex.Matches(File.ReadAllText(Path.Combine(root, "web.config")), "<machineKey ")),
                url =>
                {
                    string page = new Browser().Get(url + "Authentication.aspx");
                    Assert.Contains("name=\"userName\"", page);
                    Assert.Contains("name=\"password\"", page);
                });
        }

        /// <summary>
        /// Signs in with the demo password through the login form and returns the project list page
        /// that the signed-in user sees.
        /// </summary>
        static string SignIn(Browser b, string url, string user)
        {
            string login = b.Get(url + "Authentication.aspx");
            // The form posts back to wherever the login request ended up, which Browser.Location
            // holds after Get.
            b.Submit(b.Location.AbsoluteUri, login, "userName", user, "password", "epdemo", "External", "Sign in");
            return b.Get(url + "ProjectList.aspx");
        }

        [Fact]
        public void DemoInstallMakesTheDemoDataThatADemoSiteRestoresAfterSignOff()
        {
            // Uses port 18089, so its pid folder differs from the Clean install's.
            WholeInstall("Demo", 18089, (root, conn) =>
            {
                // The demo time entries are dated today or yesterday (RefreshDemoData).
                using (var c = new System.Data.SqlClient.SqlConnection(conn + "Pooling=false"))
                {
                    c.Open();
                    // An entry dated before yesterday would fail the check; the second query makes
                    // sure there are entries at all.
                    var cmd = new System.Data.SqlClient.SqlCommand("SELECT COUNT(*) FROM TT_EntryLog WHERE EntryDate < @p0", c);
                    cmd.Parameters.AddWithValue("@p0", DateTime.Today.AddDays(-1));
                    Assert.Equal(0, (int)cmd.ExecuteScalar());
                    Assert.NotEqual(0, (int)new System.Data.SqlClient.SqlCommand("SELECT COUNT(*) FROM TT_EntryLog", c).ExecuteScalar());
                }
                string config = Path.Combine(root, "web.config");
                // DemoMode is added as the first child of ZalteRexConfig. This works only if the
                // installed file contains the exact opening tag <ZalteRexConfig>.
                File.WriteAllText(config, File.ReadAllText(config).Replace("<ZalteRexConfig>", "<ZalteRexConfig><DemoMode value=\"yes\" />"));
            }, url =>
            {
                // A demo user signs in with the demo password and deletes a project; signing off puts it back.
                var b = new Browser();
                string page = SignIn(b, url, "pmiller");
                // Reads the project id from the list's link whose text is "Mobile App"; if no link
                // matches, id is an empty string.
                string id = Regex.Match(page, "ProjectDetails.aspx\\?id=(\\d+)\">Mobile App<").Groups[1].Value;
                page = b.Get(url + "ProjectDetails.aspx?id=" + id);
                // Posting DeleteBtn1.x and DeleteBtn1.y is how a click on that image button
                // reaches the server.
                b.Submit(b.Location.AbsoluteUri, page, Browser.Form(page, "DeleteBtn1.x", "1", "DeleteBtn1.y", "1"));
                Assert.DoesNotContain(">Mobile App<", b.Get(url + "ProjectList.aspx"));
                b.Get(url + "DoLogoff.aspx");
                // After signing off and signing in again, the deleted project is listed again.
                Assert.Contains(">Mobile App<", SignIn(b, url, "pmiller"));
            });
        }

        /// <summary>
        /// Supplies text to SharpZipLib as UTF-8 bytes for a zip entry.
        /// </summary>
        class StringSource : IStaticDataSource
        {
            readonly string text;
            public StringSource(string text) { this.text = text; }
            /// <summary>
            /// Each call returns a new stream positioned at the start, so the text can be read
            /// however many times the zip library asks for it.
            /// </summary>
            public Stream GetSource() { return new MemoryStream(System.Text.Encoding.UTF8.GetBytes(text)); }
        }
    }
}

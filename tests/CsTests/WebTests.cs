/*
 * Starts the web application through the repository's start script, once per xUnit class fixture,
 * and drives it with a small HTTP client that keeps cookies. The WebServer constructor copies the
 * web root to a temporary folder and points its config at a test database. It can also write a
 * signed trial licence into the copy, then runs start.sh with ports and paths passed in
 * environment variables. Dispose kills the processes whose pid files the script left and deletes
 * the copy. Browser scrapes a page's form fields and posts them back with the page's view state
 * and event validation values. Both test classes share the "Web" collection, so xUnit never runs
 * them at the same time.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using Xunit;
using ZalteRex.Licensing;

namespace CsTests
{
    // The web application as scripts/start.sh serves it (nginx + fastcgi-mono-server4), from a temporary copy of the
    // web root so that a licence made at run time never lands in the repository.
    public class WebServer : IDisposable
    {
        /// <summary>
        /// Five folders up from the test assembly's output folder is taken as the repository root,
        /// so this depends on the build output layout.
        /// </summary>
        static readonly string Repo = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", ".."));
        /// <summary>
        /// The random suffix keeps each server's copy apart from any other copy that exists at the
        /// same time.
        /// </summary>
        readonly string root = Path.Combine(Path.GetTempPath(), "zxweb" + Guid.NewGuid().ToString("N"));
        readonly int port;
        public string Url => "http://127.0.0.1:" + port + "/";
        public string Root => root;

        // The test database is made anew once a run, by the first server's start.
        static bool fresh;

        /// <summary>
        /// start.sh is run to completion and must exit with 0. Any other exit code throws with the
        /// script's combined output, so a failed start fails the fixture.
        /// </summary>
        protected WebServer(int port, bool licence)
        {
            // The drop runs only for the first server built in the test process, because fresh is
            // never reset.
            if (!fresh)
            {
                using (var c = new System.Data.SqlClient.SqlConnection("server=127.0.0.1,14330;Trusted_Connection=false;database=master;uid=sa;pwd=x;Pooling=false"))
                { c.Open(); new System.Data.SqlClient.SqlCommand("DROP DATABASE IF EXISTS ZalteRexWebTest", c).ExecuteNonQuery(); }
                fresh = true;
            }
            this.port = port;
            string src = Path.Combine(Repo, "ZalteRexWebGUI");
            foreach (string f in Directory.GetFiles(src, "*", SearchOption.AllDirectories))
            {
                // The added 1 drops the separator after the source folder, so rel is relative to
                // the web root.
                string rel = f.Substring(src.Length + 1);
                // The src and obj subfolders are not copied. The test needs the separator after
                // the name, so a top-level folder such as "srcx" is still copied.
                if (rel.StartsWith("src" + Path.DirectorySeparatorChar) || rel.StartsWith("obj" + Path.DirectorySeparatorChar)) continue;
                Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(root, rel)));
                File.Copy(f, Path.Combine(root, rel));
            }
            string config = Path.Combine(root, "web.config");
            // A plain text replace: if the config lacks exactly "database=ZalteRex;", the copy
            // keeps its original database name without any error.
            File.WriteAllText(config, File.ReadAllText(config).Replace("database=ZalteRex;", "database=ZalteRexWebTest;"));
            // The licence is signed before it is saved, into the copy's root, so the repository's
            // web root never gets one.
            if (licence)
            {
                var lf = new LicFile();
                lf.Create();
                lf.Serial = SerialNo.Generate(SerialNo.SerialTypeEnum.InitialTrial);
                lf.InstallationDate = DateTime.Today;
                lf.Person = "Test"; lf.Company = "Test Co"; lf.Email = "test@example.com"; lf.MaxUsersCount = "5";
                lf.LicenseLocation = Path.Combine(root, "EasyLicense.config");
                lf.SignLicense();
                lf.SaveLicense();
            }
            var psi = new ProcessStartInfo("bash", Path.Combine(Repo, "scripts", "start.sh")) { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
            psi.EnvironmentVariables["WEBROOT"] = root;
            psi.EnvironmentVariables["WEBPORT"] = port.ToString();
            // The FastCGI port is the web port plus 1000, so 18080 gives 19080 and 18081 gives
            // 19081, and the two fixtures never share a port.
            psi.EnvironmentVariables["FCGIPORT"] = (port + 1000).ToString();
            psi.EnvironmentVariables["DBNAME"] = "ZalteRexWebTest";
            psi.EnvironmentVariables["NOBUILD"] = "1";
            using (var p = Process.Start(psi))
            {
                // Reads all of stdout and then all of stderr, so this returns only after the
                // script closes both streams.
                string output = p.StandardOutput.ReadToEnd() + p.StandardError.ReadToEnd();
                p.WaitForExit();
                if (p.ExitCode != 0) throw new Exception("start.sh failed: " + output);
            }
        }

        public void Dispose()
        {
            foreach (string name in new[] { "fcgi.pid", "nginx.pid" })
            {
                // The pid files sit in a folder named after the web port, so each fixture finds
                // only its own processes.
                string pid = Path.Combine("/tmp/zalterex-" + port, name);
                // A missing pid file is skipped, so nothing is killed for a process that never
                // wrote one.
                if (!File.Exists(pid)) continue;
                string id = File.ReadAllText(pid).Trim();
                Process.Start("kill", id).WaitForExit();
                // The next server may take these ports as soon as they are free.
                for (int i = 0; i < 100 && Directory.Exists("/proc/" + id); i++) System.Threading.Thread.Sleep(100);
            }
            // Recursive, so the copied web root and any licence written into it are both removed.
            Directory.Delete(root, true);
        }
    }

    /// <summary>
    /// Fixed ports: 18080 serves without a licence and 18081 with one.
    /// </summary>
    public class UnlicensedWebServer : WebServer { public UnlicensedWebServer() : base(18080, false) { } }
    public class LicensedWebServer : WebServer { public LicensedWebServer() : base(18081, true) { } }

    // A browser's session: cookies kept across requests and redirects followed.
    public class Browser
    {
        /// <summary>
        /// One container per Browser, so session cookies carry across every Get and Submit; a new
        /// Browser starts a new session.
        /// </summary>
        readonly CookieContainer cookies = new CookieContainer();
        /// <summary>
        /// Each request sets this to the final URI after redirects, which the tests check to see
        /// where a request landed.
        /// </summary>
        public Uri Location;

        public string Get(string url) => Send(url, null);

        // The page's form as a browser posts it (inputs, checked boxes, selected options), changed by name/value pairs
        // (a null value leaves the field out); an image button is clicked as "name.x".
        public static string[] Form(string page, params string[] changes)
        {
            // Keyed by field name, so a later input with the same name overwrites an earlier one.
            var f = new Dictionary<string, string>();
            foreach (Match m in Regex.Matches(page, "<input([^>]*)>"))
            {
                // An input without a type counts as text.
                string a = m.Groups[1].Value, type = Attr(a, "type") ?? "text", name = Attr(a, "name");
                // Names starting with "__" are left to Submit, which adds view state itself.
                // Buttons and file inputs are never posted unless a change names them.
                if (name == null || name.StartsWith("__") || type == "submit" || type == "image" || type == "file") continue;
                // "checked" is looked for anywhere in the attribute text, not only as its own
                // attribute.
                if ((type == "checkbox" || type == "radio") && !a.Contains("checked")) continue;
                // A checked checkbox without a value posts "on", as browsers do.
                f[name] = Attr(a, "value") ?? (type == "checkbox" ? "on" : "");
            }
            foreach (Match m in Regex.Matches(page, "<select[^>]*name=\"([^\"]*)\"[^>]*>(.*?)</select>", RegexOptions.Singleline))
            {
                // Matches only when selected comes before value in the option tag. Otherwise the
                // first option is used, and a select with no option is left out.
                Match o = Regex.Match(m.Groups[2].Value, "<option selected=\"selected\" value=\"([^\"]*)\"");
                if (!o.Success) o = Regex.Match(m.Groups[2].Value, "<option value=\"([^\"]*)\"");
                if (o.Success) f[WebUtility.HtmlDecode(m.Groups[1].Value)] = WebUtility.HtmlDecode(o.Groups[1].Value);
            }
            // Changes are name/value pairs; an odd count throws when the missing value is read.
            for (int i = 0; i < changes.Length; i += 2)
                if (changes[i + 1] == null) f.Remove(changes[i]); else f[changes[i]] = changes[i + 1];
            var list = new List<string>();
            // Flattened to name, value, name, value, the layout that Submit takes.
            foreach (var kv in f) { list.Add(kv.Key); list.Add(kv.Value); }
            return list.ToArray();
        }

        static string Attr(string a, string name)
        {
            // The word boundary stops "name" from matching inside "xname=", though "data-name="
            // still matches because of the hyphen.
            Match m = Regex.Match(a, "\\b" + name + "=\"([^\"]*)\"");
            // Values are HTML-decoded, so "&amp;" comes back as "&".
            return m.Success ? WebUtility.HtmlDecode(m.Groups[1].Value) : null;
        }

        // Posts the page's form back with the given fields, as a click on a button of the page does.
        public string Submit(string url, string page, params string[] fields)
        {
            var body = new StringBuilder();
            // Matches only when the attributes appear in the order name, id, value. Each value is
            // URL-escaped, because view state often holds '+', '/' and '='.
            foreach (Match m in Regex.Matches(page, "name=\"(__VIEWSTATE|__EVENTVALIDATION)\" id=\"\\w+\" value=\"([^\"]*)\""))
                body.Append(m.Groups[1].Value + "=" + Uri.EscapeDataString(m.Groups[2].Value) + "&");
            // Field values are escaped but names are not. The trailing '&' is left in the body.
            for (int i = 0; i < fields.Length; i += 2)
                body.Append(fields[i] + "=" + Uri.EscapeDataString(fields[i + 1]) + "&");
            return Send(url, body.ToString());
        }

        string Send(string url, string form)
        {
            // A null form sends a GET. HttpWebRequest follows redirects by default, which is how
            // Location ends up on the page a redirect points to.
            var rq = (HttpWebRequest)WebRequest.Create(url);
            rq.CookieContainer = cookies;
            if (form != null)
            {
                rq.Method = "POST";
                rq.ContentType = "application/x-www-form-urlencoded";
                byte[] data = Encoding.UTF8.GetBytes(form);
                using (var s = rq.GetRequestStream()) s.Write(data, 0, data.Length);
            }
            // GetResponse throws WebException for an error status, so a server error fails the
            // test rather than returning a page.
            using (var rs = (HttpWebResponse)rq.GetResponse())
            using (var r = new StreamReader(rs.GetResponseStream()))
            {
                Location = rs.ResponseUri;
                return r.ReadToEnd();
            }
        }
    }

    /// <summary>
    /// Marker class that names the collection both web test classes join.
    /// </summary>
    [CollectionDefinition("Web")] public class WebCollection { }

    [Collection("Web")]
    public class WebLicenceTests : IClassFixture<UnlicensedWebServer>
    {
        readonly UnlicensedWebServer server;
        public WebLicenceTests(UnlicensedWebServer server) { this.server = server; }

        /// <summary>
        /// Lists every top-level .aspx page in the served copy. Checking for UserList.aspx first
        /// keeps an empty list from passing without testing anything.
        /// </summary>
        [Fact]
        public void WithoutLicenceEveryPageAnswersWithLicFail()
        {
            var pages = new List<string>();
            foreach (string f in Directory.GetFiles(server.Root, "*.aspx")) pages.Add(Path.GetFileName(f));
            Assert.Contains("UserList.aspx", pages);
            foreach (string page in pages)
                Assert.Contains("<span id=\"lblLicCor\">", new Browser().Get(server.Url + page));
        }
    }

    [Collection("Web")]
    public class WebSignInTests : IClassFixture<LicensedWebServer>
    {
        readonly LicensedWebServer server;
        public WebSignInTests(LicensedWebServer server) { this.server = server; }

        /// <summary>
        /// Default.aspx without a session must redirect to the sign-in page. The post names the
        /// "External" button and its value itself, because Form and Submit never add buttons.
        /// </summary>
        string SignIn(Browser b, string password)
        {
            string login = b.Get(server.Url + "Default.aspx");
            Assert.EndsWith("/Authentication.aspx", b.Location.AbsolutePath);
            return b.Submit(b.Location.AbsoluteUri, login, "userName", "Administrator", "password", password, "External", "Sign in");
        }

        [Fact]
        public void WrongPasswordIsRefused()
        {
            var b = new Browser();
            // A wrong password keeps the browser on the sign-in page, showing the password field
            // again.
            string page = SignIn(b, "wrong");
            Assert.EndsWith("/Authentication.aspx", b.Location.AbsolutePath);
            Assert.Contains("name=\"password\"", page);
            // No session was made, so a protected page also sends the browser back to sign-in.
            b.Get(server.Url + "UserList.aspx");
            Assert.EndsWith("/Authentication.aspx", b.Location.AbsolutePath);
        }

        [Fact]
        public void AdministratorSignsInToTheUserListWithTheMenu()
        {
            var b = new Browser();
            string page = SignIn(b, "admin");
            // A good sign-in lands on UserList.aspx, with the user's name, the Administration menu
            // entry and the menu script's closing call in the page.
            Assert.Equal("/UserList.aspx", b.Location.AbsolutePath);
            Assert.Contains(">Administrator</span>", page);
            Assert.Contains("\"Administration\"", page);
            Assert.Contains("stm_em();", page);
        }

        [Fact]
        public void LogOffEndsTheSession()
        {
            var b = new Browser();
            SignIn(b, "admin");
            Assert.Equal("/UserList.aspx", b.Location.AbsolutePath);
            // Sign-out is a plain GET, which ends on the sign-in page. The session cookie must no
            // longer open UserList.aspx afterwards.
            b.Get(server.Url + "DoLogoff.aspx");
            Assert.EndsWith("/Authentication.aspx", b.Location.AbsolutePath);
            b.Get(server.Url + "UserList.aspx");
            Assert.EndsWith("/Authentication.aspx", b.Location.AbsolutePath);
        }
    }
}

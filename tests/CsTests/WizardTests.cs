/*
 * Drives the installer wizard's WinForms pages on an X display under Mono. A static constructor
 * makes sure an X server is running on :99. OnUi runs each test body on an STA thread whose timer
 * closes message boxes and records their texts in the shared Messages list. Helpers find controls
 * by type, name or text and click buttons. The wizard keeps its choices in a static Selection type
 * and its exit code in App.result, both read here. That shared static state is why the class sits
 * in a collection that never runs in parallel with others.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using Xunit;
using ZalteRex.DWizard;
using ZalteRex.DWizard.Helpers;

namespace CsTests
{
    /// <summary>
    /// DisableParallelization makes this collection run on its own, never alongside the web tests.
    /// </summary>
    [CollectionDefinition("Installer statics", DisableParallelization = true)]
    public class InstallerStatics { }

    // The wizard's forms run on their own STA thread on the X display :99 (Xvfb); message boxes are
    // closed by a timer and their texts collected.
    [Collection("Installer statics")]
    public class WizardTests
    {
        /// <summary>
        /// Shared by every test; tests that check Messages.Single() clear it first.
        /// </summary>
        static readonly List<string> Messages = new List<string>();

        static WizardTests()
        {
            // Only when DISPLAY is unset or already ":99"; any other display is used as it is.
            if ((Environment.GetEnvironmentVariable("DISPLAY") ?? ":99") == ":99")
            {
                // A killed Xvfb leaves its socket and lock file behind: :99 is up while the lock's process lives;
                // a new Xvfb takes over the stale lock and makes the socket anew.
                string sock = "/tmp/.X11-unix/X99";
                // Started is one second in the past, so the loop waits until the socket is
                // rewritten, for at most about five seconds. A missing socket reads as a very old
                // write time, so the loop keeps waiting.
                DateTime started = DateTime.UtcNow.AddSeconds(-1);
                // The lock file holds the X server's pid. If that process is gone in /proc, the
                // lock is stale and a new server is started.
                if (!File.Exists("/tmp/.X99-lock") || !Directory.Exists("/proc/" + File.ReadAllText("/tmp/.X99-lock").Trim()))
                {
                    // The X server is not waited on or stopped; it stays up for later tests and
                    // runs.
                    Process.Start("Xvfb", ":99 -screen 0 1024x768x24");
                    while (File.GetLastWriteTimeUtc(sock) < started && DateTime.UtcNow < started.AddSeconds(6)) Thread.Sleep(100);
                }
                // Set in this process so that WinForms, opened after this, uses display :99.
                Environment.SetEnvironmentVariable("DISPLAY", ":99");
            }
        }

        static void OnUi(Action body)
        {
            Exception error = null;
            var t = new Thread(() =>
            {
                // A WinForms timer ticks on this thread's message loop, so it can close boxes only
                // while the body pumps messages, as ShowDialog, DoEvents and modal boxes do.
                var closer = new System.Windows.Forms.Timer { Interval = 200 };
                closer.Tick += delegate
                {
                    foreach (Form f in Application.OpenForms.Cast<Form>().Where(f => f.GetType().Name == "MessageBoxForm").ToList())
                    {
                        // The text comes from a non-public field of Mono's message box form and is
                        // null if that field is not there.
                        Messages.Add(f.GetType().GetField("msgbox_text", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)?.GetValue(f) as string);
                        f.Close();
                    }
                };
                closer.Start();
                // The exception is caught on the thread and rethrown on the caller with the
                // collected messages. Left unhandled on a plain thread, it would end the whole
                // process.
                try { body(); } catch (Exception e) { error = e; }
                closer.Dispose();
            });
            t.SetApartmentState(ApartmentState.STA);
            t.Start();
            t.Join();
            if (error != null) throw new Exception("UI thread " + error + "\n" + string.Join("\n", Messages));
        }

        static List<T> All<T>(Control root) where T : Control
        {
            // Depth-first, with each parent before its children. Tests index into this order, so
            // boxes[0] is the first text box found.
            return root.Controls.Cast<Control>().SelectMany(c => (c is T ? new[] { (T)c } : new T[0]).Concat(All<T>(c))).ToList();
        }

        static T Find<T>(Control root, string name = null) where T : Control
        {
            // Matches on Name or Text. A null name returns the first control of the type found in
            // All's order.
            return All<T>(root).FirstOrDefault(c => name == null || c.Name == name || c.Text == name);
        }

        static object Sel(string name)
        {
            // Reads a static property by name through reflection; an unknown name throws.
            return typeof(App).Assembly.GetType("ZalteRex.DWizard.Selection").GetProperty(name).GetValue(null);
        }

        static void Click(Form w, string button)
        {
            Find<Button>(w, button).PerformClick();
            // DoEvents runs the queued messages, so the page change and any message box timer tick
            // happen before the next step.
            Application.DoEvents();
        }

        // On a host without SQL Server enumeration (Mono) the server page's first list fails: the page
        // shows its message and ends the wizard; SqlHelper keeps the empty list, so a new wizard's page
        // offers the saved instance and a typed name.
        static WizardNew AtDatabasePage(string root, string server, bool again = true)
        {
            // Silent modes are turned off so the wizard shows its pages and message boxes.
            SilentHelper.SilentMode = NativeSilentHelper.NativeSilentMode = false;
            var w = new WizardNew();
            w.Show();
            Find<TextBox>(w).Text = root;
            Click(w, "Next >");
            // Retried only once: the second call passes false, so a wizard that closes again is
            // returned as it is.
            if (w.IsDisposed && again) return AtDatabasePage(root, server, false);
            Find<ComboBox>(w).Text = server;
            Click(w, "Next >");
            return w;
        }

        /// <summary>
        /// Stands in for picking a web site in the list: only the ParentVirtualFolder selection is
        /// set, to a new VirtualDirectoryInfo.
        /// </summary>
        static void ChooseWebSite() =>
            typeof(App).Assembly.GetType("ZalteRex.DWizard.Selection").GetProperty("ParentVirtualFolder").SetValue(null, new VirtualDirectoryInfo());

        // No IIS here: the web site list stays empty and Next keeps the user on the page with the wizard's message;
        // with a web site's root folder chosen (as the list's choice sets it), Next goes on.
        static void PastIisPage(WizardNew w, string folder)
        {
            Assert.Empty(Find<ComboBox>(w).Items);
            Assert.Equal(folder, Find<TextBox>(w).Text);
            Messages.Clear();
            Click(w, "Next >");
            // Single also checks that exactly one message box appeared.
            Assert.Equal("You must specify virtual folder for ZalteRex .NET before continuing", Messages.Single());
            Assert.Equal(folder, Find<TextBox>(w).Text);
            ChooseWebSite();
            Click(w, "Next >");
            Assert.Equal(folder, Sel("VirtualFolderName"));
        }

        [Fact]
        public void SteppingToFinishFillsSelectionAndRunsTheInstall()
        {
            string root = Path.Combine(Path.GetTempPath(), "ep_wiz_" + Guid.NewGuid().ToString("N"));
            // The package lies next to the installer assembly and holds only the repository's
            // web.config; the finally block deletes it.
            string zip = Path.Combine(Path.GetDirectoryName(typeof(App).Assembly.Location), "ZalteRex.zip");
            using (var z = ICSharpCode.SharpZipLib.Zip.ZipFile.Create(zip))
            {
                z.BeginUpdate();
                z.Add(new ICSharpCode.SharpZipLib.Zip.StaticDiskDataSource(Path.Combine(Repo, "ZalteRexWebGUI", "web.config")), "web.config");
                z.CommitUpdate();
            }
            // Setup keeps a licence already in the install folder: an initial trial, made at run time.
            Directory.CreateDirectory(root);
            var lf = new ZalteRex.Licensing.LicFile();
            lf.Create();
            lf.Serial = ZalteRex.Licensing.SerialNo.Generate(ZalteRex.Licensing.SerialNo.SerialTypeEnum.InitialTrial);
            lf.InstallationDate = DateTime.Today;
            lf.Person = "Test"; lf.Company = "Test Co"; lf.Email = "test@example.com"; lf.MaxUsersCount = "5";
            lf.LicenseLocation = Path.Combine(root, "EasyLicense.config");
            lf.SignLicense();
            lf.SaveLicense();
            string status = null; int step = 0;
            try
            {
                OnUi(() =>
                {
                    var w = AtDatabasePage(root, "127.0.0.1,14330");
                    var boxes = All<TextBox>(w);
                    // In All's order, the database page's boxes are the database name, the user
                    // name and the password.
                    boxes[0].Text = "ep_wiz"; boxes[1].Text = "sa"; boxes[2].Text = "x";
                    Click(w, "Next >");
                    PastIisPage(w, Path.GetFileName(root));
                    Find<CheckBox>(w, "enableNotif").Checked = true;
                    Find<TextBox>(w, "emailServer").Text = "127.0.0.1";
                    Find<TextBox>(w, "fromAddress").Text = "ep@example.com";
                    Find<TextBox>(w, "fromName").Text = "EP";
                    Click(w, "Next >");
                    // The folder choice must switch the attachment mode to File; choosing the
                    // database again sets the Database mode checked later.
                    Find<RadioButton>(w, "attachToFolder").PerformClick();
                    Assert.Equal("File", Sel("AttachmentSaveMode").ToString());
                    Find<RadioButton>(w, "attachInDB").PerformClick();
                    Click(w, "Next >");
                    Messages.Clear();
                    var progress = Find<ProgressBar>(w);
                    // The last label beside the progress bar is taken as the status text that
                    // setup shows.
                    var label = progress.Parent.Controls.OfType<Label>().Last();
                    Click(w, "Finish");
                    status = label.Text; step = progress.Value;
                });
                var o = (ZalteRex.DWizard.Helpers.Database.SqlServerOptions)((ZalteRex.DWizard.Database.IDbInstaller)Sel("DBInstaller")).Options;
                // All values are joined with "|" into one string, so a single assertion shows
                // every mismatch at once. False is UseExistingDatabase and "Clean" is the database
                // mode.
                Assert.Equal(string.Join("|", root, "127.0.0.1,14330", "ep_wiz", "sa", "x", false, "Clean", true, "127.0.0.1", "ep@example.com", "EP", "Database"),
                    string.Join("|", Sel("InstallDir"), o.Instance, o.Database, o.UserName, o.Password, o.UseExistingDatabase, Sel("DBMode"),
                        Sel("NotificationsEnabled"), Sel("NotificationsEmailServer"), Sel("NotificationsFromAddress"), Sel("NotificationsFromName"), Sel("AttachmentSaveMode")));
                // The web part runs first: the package is unpacked, then precompiling asks the Windows
                // registry for the framework folder, which Mono lacks; setup reports that and ends with 1.
                Assert.True(File.Exists(Path.Combine(root, "web.config")));
                // Setup stops at the precompiling step with the bar at 5, and App.result is 1. The
                // finally block sets App.result back to 0 for other tests.
                Assert.Equal("Precompiling a web site|5|1", status + "|" + step + "|" + App.result);
                Assert.Contains("Critical error during installation: System.NotImplementedException", Messages.Single());
            }
            finally { App.result = 0; File.Delete(zip); Directory.Delete(root, true); }
        }

        [Fact]
        public void BackKeepsTheEnteredValues()
        {
            OnUi(() =>
            {
                // This folder is never created by the test, and the test does not go past the
                // pages.
                var w = AtDatabasePage("/tmp/ep_back", "127.0.0.1,14330");
                All<TextBox>(w)[0].Text = "ep_back";
                Click(w, "Next >");
                Find<TextBox>(w).Text = "ep_vdir";
                ChooseWebSite();
                Click(w, "Next >");
                Find<TextBox>(w, "emailServer").Text = "mail.example.com";
                // Three Backs lead from the e-mail page through the web site page and the database
                // page to the server page. Three Nexts then return, and each page must still hold
                // its text.
                Click(w, "< Back");
                Assert.Equal("ep_vdir", Find<TextBox>(w).Text);
                Click(w, "< Back");
                Click(w, "< Back");
                Assert.Equal("127.0.0.1,14330", Find<ComboBox>(w).Text);
                Click(w, "Next >");
                Assert.Equal("ep_back", All<TextBox>(w)[0].Text);
                Click(w, "Next >");
                Click(w, "Next >");
                Assert.Equal("mail.example.com", Find<TextBox>(w, "emailServer").Text);
                // Closed here, while still on the UI thread that owns it.
                w.Close();
            });
        }

        [Fact]
        public void LicenceCancelEndsSetup()
        {
            DialogResult result = DialogResult.None;
            OnUi(() =>
            {
                // Cancel is clicked once the form is shown, so ShowDialog returns right after.
                var form = new LicenseForm();
                form.Shown += delegate { Find<Button>(form, "Cancel").PerformClick(); };
                result = form.ShowDialog();
            });
            // App.Main ends setup with 1 on this answer.
            Assert.Equal(DialogResult.Cancel, result);
        }

        /// <summary>
        /// The same repository root as WebServer's: five folders above the output folder.
        /// </summary>
        static readonly string Repo = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", ".."));
    }
}

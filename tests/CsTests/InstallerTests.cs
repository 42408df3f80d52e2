using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using ICSharpCode.SharpZipLib.Zip;
using Xunit;
using ZalteRex.DWizard;
using ZalteRex.DWizard.Database;

namespace CsTests
{
    // The installer keeps its settings in static fields, so these tests run one after another.
    public class InstallerTests
    {
        static readonly string Zip = Path.Combine(Path.GetDirectoryName(typeof(App).Assembly.Location), "ZalteRex.zip");
        static readonly string Port = Environment.GetEnvironmentVariable("SQLSTANDIN_PORT") ?? "14330";

        [Fact]
        public void MissingPackageEndsWithOneAndLogLine()
        {
            File.Delete(Zip);
            File.Delete("EPSilentInstall.log");
            int rc = App.InstallInSilentModeDatabaseOnly(new Dictionary<string, object> { { "DBInstallType", "Clean" } });
            Assert.Equal(1, rc);
            Assert.Contains("No ZalteRex.zip file in installer dir", File.ReadAllText("EPSilentInstall.log"));
        }

        [Fact]
        public void ParameterCheckRefusesMissingParameter()
        {
            var ex = Assert.Throws<InvalidOperationException>(() =>
                App.InstallInSilentModeWebAppOnly(new Dictionary<string, object> { { "RootDir", "/tmp/x" } }));
            Assert.Equal("Parameter Alias not found.", ex.Message);
        }

        [Fact]
        public void DatabaseOnlyInstallCreatesDatabase()
        {
            string db = "ep_inst_" + Guid.NewGuid().ToString("N").Substring(0, 8);
            string conn = "server=127.0.0.1," + Port + ";Trusted_Connection=false;database=" + db + ";uid=sa;pwd=x;";
            using (var z = ZipFile.Create(Zip)) { z.BeginUpdate(); z.AddDirectory("bin"); z.CommitUpdate(); }
            try
            {
                int rc = App.InstallInSilentModeDatabaseOnly(new Dictionary<string, object> {
                    { "DBInstallType", "Clean" }, { "DBConnectionString", conn } });
                Assert.Equal(0, rc);
                using (var c = new SqlConnection(conn + "Pooling=false"))
                {
                    c.Open();
                    var cmd = new SqlCommand("SELECT Password FROM TT_Users WHERE UserID = 1", c);
                    Assert.Equal(SqlServerInstaller.Encrypt("admin"), cmd.ExecuteScalar());
                    Assert.Equal(DBNull.Value, new SqlCommand("SELECT EmailServer FROM TT_Options", c).ExecuteScalar());
                }
            }
            finally
            {
                File.Delete(Zip);
                using (var c = new SqlConnection(conn.Replace(db, "master") + "Pooling=false"))
                { c.Open(); new SqlCommand("DROP DATABASE [" + db + "]", c).ExecuteNonQuery(); }
            }
        }

        [Fact]
        public void WebAppOnlyInstallUnpacksAndWritesConfig()
        {
            string root = Path.Combine(Path.GetTempPath(), "ep_web_" + Guid.NewGuid().ToString("N"));
            string conn = "server=127.0.0.1," + Port + ";Trusted_Connection=false;database=ZalteRex;uid=sa;pwd=x;";
            using (var z = ZipFile.Create(Zip))
            {
                z.BeginUpdate();
                z.Add(new StringSource("<configuration><system.web><httpRuntime maxRequestLength=\"10000\" /></system.web></configuration>"), "web.config");
                z.Add(new StringSource("x"), "bin/ZalteRex.Common.dll");
                z.CommitUpdate();
            }
            try
            {
                int rc = App.InstallInSilentModeWebAppOnly(new Dictionary<string, object> {
                    { "RootDir", root }, { "Alias", "ep" }, { "AppRoot", "http://127.0.0.1/ep" }, { "TrialLicense", false },
                    { "DBConnectionString", conn }, { "AttachmentSaveMode", RenmeVio.ZalteRex.Service.Enums.AttachmentSaveModeID.Database } });
                Assert.Equal(0, rc);
                Assert.True(File.Exists(Path.Combine(root, "bin", "ZalteRex.Common.dll")));
                var doc = new System.Xml.XmlDocument();
                doc.Load(Path.Combine(root, "web.config"));
                Assert.Equal(conn, doc.SelectSingleNode("/configuration/SolvetixConfig/Storage/@connectionString").Value);
                Assert.NotNull(doc.SelectSingleNode("/configuration/ZalteRexConfig/Uploading[@mode='db']"));
                Assert.Matches("^[0-9a-f]{64}$", doc.SelectSingleNode("//system.web/machineKey/@validationKey").Value);
                Assert.False(File.Exists(Path.Combine(root, "EasyLicense.config")));
            }
            finally { File.Delete(Zip); if (Directory.Exists(root)) Directory.Delete(root, true); }
        }

        class StringSource : IStaticDataSource
        {
            readonly string text;
            public StringSource(string text) { this.text = text; }
            public Stream GetSource() { return new MemoryStream(System.Text.Encoding.UTF8.GetBytes(text)); }
        }
    }
}

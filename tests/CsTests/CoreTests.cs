/*
 * Runs two xUnit tests of the core library, each inside a throwaway AppDomain whose "root" data
 * points at a fresh temp folder. Each test passes a static callback to Isolated; the callback runs
 * in the new domain and stores a string under "result", which the test compares with an expected
 * one. TempRootFileHelper resolves file names against that root, so the licence and config files
 * go to the temp folder.
 */
using System;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using Solvetix.Core;
using Solvetix.Core.Data;
using Solvetix.Core.Interfaces;
using ZalteRex.Licensing;
using Xunit;

/// <summary>
/// Resolves files in the temporary web root that a test keeps in its AppDomain's "root" data.
/// </summary>
public class TempRootFileHelper : IFileHelper
{
    public string GetFilePath(string fileName)
    {
        return Path.Combine((string)AppDomain.CurrentDomain.GetData("root"), fileName);
    }
}

public class CoreTests
{
    // Solvetix.Core.Configuration and the licence cache of PostProcessHandler1 are process-wide,
    // so each test runs in its own AppDomain and hands back a string.
    static string Isolated(CrossAppDomainDelegate body, string root, string configFile = null)
    {
        var setup = AppDomain.CurrentDomain.SetupInformation;
        if (configFile != null) setup.ConfigurationFile = configFile;
        // The new domain copies this domain's setup, so it finds the test assemblies; only the
        // config file is swapped. The domain is unloaded in finally, even when the callback
        // throws.
        var d = AppDomain.CreateDomain("core" + Guid.NewGuid().ToString("N"), null, setup);
        try
        {
            d.SetData("root", root);
            d.DoCallBack(body);
            // If the callback never sets "result", this returns null.
            return (string)d.GetData("result");
        }
        finally { AppDomain.Unload(d); }
    }

    static string NewRoot()
    {
        var dir = Path.Combine(Path.GetTempPath(), "core" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(dir);
        return dir;
    }

    static void ExpandParameters()
    {
        var lf = new LicFile();
        lf.Create();
        lf.Serial = SerialNo.Generate(SerialNo.SerialTypeEnum.InitialTrial);
        lf.InstallationDate = DateTime.Today;
        lf.Person = "Test"; lf.Company = "Test Co"; lf.Email = "test@example.com"; lf.MaxUsersCount = "5";
        Configuration.FileHelper = new TempRootFileHelper();
        // FileHelper is set before GetFilePath is called, so the signed licence lands in this
        // domain's temp root before the data provider is used.
        lf.LicenseLocation = Configuration.FileHelper.GetFilePath("EasyLicense.config");
        lf.SignLicense();
        lf.SaveLicense();

        // The test expects each array to become one parameter per element (@p1_0, @p1_1), an empty
        // array to become IN (0), and a byte array to stay one parameter holding both bytes
        // (bytes2).
        var cmd = (SqlCommand)new SQLDataProvider().GetGenericCommand("SELECT * FROM T WHERE A IN ? AND B IN ? AND C=?",
            new[] { 4, 5 }, new int[0], new byte[] { 1, 2 });
        AppDomain.CurrentDomain.SetData("result", cmd.CommandText + "|" + string.Join(",",
            cmd.Parameters.Cast<SqlParameter>().Select(p => p.ParameterName + "=" + (p.Value is byte[] ? "bytes" + ((byte[])p.Value).Length : p.Value))));
    }

    [Fact]
    public void GenericCommandExpandsArraysAndKeepsByteArraysWhole()
    {
        Assert.Equal("SELECT * FROM T WHERE A IN (@p1_0,@p1_1) AND B IN (0) AND C=@p3|@p1_0=4,@p1_1=5,@p3=bytes2",
            Isolated(ExpandParameters, NewRoot()));
    }

    static void ReadSection()
    {
        string chain;
        try
        {
            System.Configuration.ConfigurationSettings.GetConfig("SolvetixConfig");
            chain = "no exception";
        }
        catch (Exception ex)
        {
            // Global.asax looks three InnerExceptions down.
            chain = (ex is System.Configuration.ConfigurationException) + " " + ex.InnerException.InnerException.InnerException.GetType().FullName;
        }
        // Settings are read even after the exception, to show that the section's values were still
        // loaded. Storage mode "SQL" is expected to map to MsSQL, and the one EntityAssembly
        // element gives a count of 1.
        AppDomain.CurrentDomain.SetData("result", string.Join("|", chain, Configuration.StorageMode == Configuration.StorageModeEnum.MsSQL,
            Configuration.ConnectionString, Configuration.FileHelper.GetType().Name,
            ((System.Reflection.Assembly)Configuration.DataProviders["Database"]).GetName().Name, Configuration.EntityAssemblies.Count));
    }

    [Fact]
    public void SectionIsReadAndMissingLicenceReachesTheCaller()
    {
        var root = NewRoot();
        var config = Path.Combine(root, "web.config");
        File.WriteAllText(config, @"<?xml version=""1.0""?><configuration><configSections>
<section name=""SolvetixConfig"" type=""Solvetix.Core.SolvetixConfigSectionHanlder,Solvetix.Core"" /></configSections>
<SolvetixConfig><Storage mode=""SQL"" connectionString=""server=127.0.0.1;database=x"" />
<FileHelper provider=""TempRootFileHelper"" assembly=""CsTests"" />
<DataProvider mode=""SQL"" assembly=""ZalteRex.DataFacade.SqlProvider"" />
<EntityAssembly name=""Solvetix.Core"" /><MapperAssembly name=""Solvetix.Core"" /></SolvetixConfig></configuration>");

        Assert.Equal("True ZalteRex.Licensing.LicenseViolationException|True|server=127.0.0.1;database=x|TempRootFileHelper|ZalteRex.DataFacade.SqlProvider|1",
            Isolated(ReadSection, root, config));
    }
}

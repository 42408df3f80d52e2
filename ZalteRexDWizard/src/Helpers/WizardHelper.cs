/*
 * Loads settings from an existing install: the old web.config is read into Selection when present.
 * In a native silent upgrade, Selection's connection string is then copied into the SQL Server
 * options, and notification settings are loaded from those options.
 */
using System.IO;
using System.Windows.Forms;
using ZalteRex.DWizard.Helpers.Database;
using ICSharpCode.SharpZipLib.Zip;
using RenmeVio.ZalteRex.Service.Enums;
using Microsoft.Win32;


namespace ZalteRex.DWizard.Helpers
{
  internal static class WizardHelper
  {
    /// <summary>
    /// Always returns true once the old configuration has been read.
    /// </summary>
    public static bool checkUpgradeMode()
    {
      ReadOldConfig();
      return true;
    }

   
    public static void ReadOldConfig()
    {
      if (File.Exists(Selection.InstallDir + "\\Web.config"))
      {
        WebConfigHelper.LoadOldConfig();
      }

      //if use upgrade database
      if(SilentHelper.DBInstallType == SilentHelper.DBType.Upgrade && NativeSilentHelper.NativeSilentMode)
      {
        ((SqlServerOptions) Selection.DBInstaller.Options).ConnectionString = Selection.ConnectionString;
      }

      DatabaseHelper.TryLoadNotificationSettings((SqlServerOptions)Selection.DBInstaller.Options);
    }
  }
}

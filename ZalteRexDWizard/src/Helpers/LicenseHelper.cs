/*
 * Writes a license file named EasyLicense.config into the install directory, but only when that
 * file does not exist yet. CreateLicense checks for the file and calls createLicenseImpl only if
 * it is missing. In silent mode, createLicenseImpl writes an enterprise trial license that expires
 * 14 days from today, and only when a trial was requested; its key comes from the path in
 * SilentHelper. In interactive runs it writes an enterprise renewable license that expires 6 days
 * from today, saved with bytes read from an embedded resource.
 */
using System;
using System.IO;
using System.Reflection;
using RenmeVio.Framework.Common;
using RenmeVio.ZalteRex.Service.Licensing;
using RenmeVio.ZalteRex.Service.Security;
using RenmeVio.ZalteRex.Service;
using RenmeVio.ZalteRex.Licensing;
using ZalteRex.DWizard.Helpers.Database;

namespace ZalteRex.DWizard.Helpers
{
  class LicenseHelper
  {
    #region Methods (2)

    /// <summary>
    /// Silent mode with InstallTrialLicense off writes nothing. Both writing paths assign the
    /// licensing and security services on ApplicationServices before building and saving the
    /// License.
    /// </summary>
    internal static void createLicenseImpl()
    {
      if (SilentHelper.SilentMode )
      {
        if (SilentHelper.InstallTrialLicense)
        {
          ApplicationServices.LicensingService = new RenmeVio.ZalteRex.Service.Licensing.LicensingServiceProxy();
          ApplicationServices.SecurityService = new RenmeVio.ZalteRex.Service.Security.SecurityService();

          using (BinaryReader br = new BinaryReader(Assembly.GetExecutingAssembly().GetManifestResourceStream("ZalteRex.DWizard.ep8trial.snk")))
          {
            Byte[] snkData = br.ReadBytes((int)br.BaseStream.Length);
          }

          License license = new License();
          license.LicenseType = LicenseType.Trial;
          license.ExpirationDate = DateTime.Today.AddDays(14);
          license.EnterpriseEdition = true;

          string licenseFilePath = Path.Combine(Selection.InstallDir, "EasyLicense.config");
          license.Save(licenseFilePath, SilentHelper.PrivateKeyFilePath);
        }
      }
      else
      {
        ApplicationServices.LicensingService = new RenmeVio.ZalteRex.Service.Licensing.LicensingServiceProxy();
        ApplicationServices.SecurityService = new RenmeVio.ZalteRex.Service.Security.SecurityService();
        byte[] snkData;
        // The whole resource stream is read into memory; the int cast assumes its length fits in
        // an int.
        using (BinaryReader br = new BinaryReader(Assembly.GetExecutingAssembly().GetManifestResourceStream("ZalteRex.DWizard.ep8trial.snk")))
        {
          snkData = br.ReadBytes((int)br.BaseStream.Length);
        }

        License license = new License();
        license.LicenseType = LicenseType.Renewable;
        license.ExpirationDate = DateTime.Today.AddDays(6);
        license.EnterpriseEdition = true;

        string licenseFilePath = Path.Combine(Selection.InstallDir, "EasyLicense.config");
        license.Save(licenseFilePath, snkData);
      }
    }

    internal static void CreateLicense()
    {
      string licenseFilePath = Path.Combine(Selection.InstallDir, "EasyLicense.config");
      if (!File.Exists(licenseFilePath))
      {
        createLicenseImpl();
      }
    }

  #endregion Methods
  }
}

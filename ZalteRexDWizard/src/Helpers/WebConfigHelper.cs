/*
 * Reads and rewrites the web.config in the install directory. LoadOldConfig evaluates each XPath
 * in WebConfigValues against the existing file and stores each match in the Selection property of
 * the same name through reflection. WriteFile collects the current Selection values into a
 * name-to-value map, applying silent-mode overrides from SilentHelper. It hands that map to
 * GenerateConfig, which runs an embedded XSLT with those values as parameters and swaps the output
 * in over web.config. Before the key is read, WriteFile calls EnsureMachineKeyValid, which
 * replaces a missing or non-hex PasswordHashKey.
 */
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using RenmeVio.ZalteRex.Service.Enums;
using System.Xml;
using System.Xml.XPath;
using System.Xml.Xsl;
using ZalteRex.DWizard.Helpers.Database;
using System;


namespace ZalteRex.DWizard.Helpers
{
  internal static class WebConfigHelper
  {
    /// <summary>
    /// Maps a Selection property name to the XPath that locates its value in web.config. Text from
    /// '#' on is dropped when the property is looked up, so ConnectionString#1 and
    /// ConnectionString#2 both feed ConnectionString; if both match, whichever is applied last
    /// wins. The part before '#' must name a public static property with a setter on Selection,
    /// otherwise the reflection lookup fails.
    /// </summary>
    private static readonly Dictionary<string, string> WebConfigValues = new Dictionary<string, string>
                                                          {
                                                             //Storage
                                                            {"ConnectionString#1", "//SolvetixConfig/Storage/@connectionString"},
                                                            {"ConnectionString#2", "/configuration/connectionStrings/add[@name='Dev']/@connectionString"},
                                                            //ZalteRex
                                                            {"ApplicationRoot", "/configuration/ZalteRex/ApplicationRoot"},
                                                            {"Ep4CompatibilityOptions", "/configuration/ZalteRex/EP4CompatibilityOptions"},
                                                            {"UseActualCompletionDateForDependencies", "/configuration/ZalteRex/UseActualCompletionDateForDependencies"},
                                                            {"UseRichActivityName", "/configuration/ZalteRex/UseRichActivityName"},
                                                            {"AttachmentSaveModeString", "/configuration/ZalteRex/AttachmentSaveMode"},
                                                            {"DirectoryStorage", "/configuration/ZalteRex/DirectoryForStorageFile"},
                                                              //S3
                                                            {"Prefix", "/configuration/ZalteRex/Prefix"},
                                                            {"BucketForStorageFileInAmazonS3", "/configuration/ZalteRex/BucketForStorageFileInAmazonS3"},
                                                            {"AuthenticationMode", "/configuration/system.web/authentication/@mode"},
                                                            {"AttachmentsSpace", "/configuration/ZalteRex/AttachmentsSpace"},
                                                            //Native
                                                            {"PasswordHashKey", "/configuration/system.web/machineKey/@validationKey"},
                                                            {"MaxRequestLength", "/configuration/system.web/httpRuntime/@maxRequestLength"},
                                                            {"SessionStateMode", "/configuration/system.web/sessionState/@mode"},
                                                            {"SessionStateConnString", "/configuration/system.web/sessionState/@sqlConnectionString"},
                                                            {"SessionStateCookieless", "/configuration/system.web/sessionState/@cookieless"},
                                                            {"SessionStateTimeout", "/configuration/system.web/sessionState/@timeout"},
                                                            {"SessionStateServerConnString", "/configuration/system.web/sessionState/@stateConnectionString"},
                                                            {"PublicKey", "/configuration/appSettings/add[@key='PublicKey']/@value"},
                                                            {"SecretKey", "/configuration/appSettings/add[@key='SecretKey']/@value"},

                                                            {"CustomizationOptions", "/configuration/Customization"},

                                                            {"UserServicePath", "/configuration/system.serviceModel/services/service[@name='RenmeVio.ZalteRex.Wcf.Services.UserService']/endpoint[@binding='customBinding']/@address"},
                                                            {"ActivityServicePath", "/configuration/system.serviceModel/services/service[@name='RenmeVio.ZalteRex.Wcf.Services.ActivityService']/endpoint[@binding='customBinding']/@address"},
                                                            {"ProjectServicePath", "/configuration/system.serviceModel/services/service[@name='RenmeVio.ZalteRex.Wcf.Services.ProjectService']/endpoint[@binding='customBinding']/@address"},
                                                            {"APICommonOperationServicePath", "/configuration/system.serviceModel/services/service[@name='RenmeVio.Framework.SharedServices.APICommonOperationService']/endpoint[@bindingConfiguration='APIBaseCommonOperationsBinding']/@address"},
                                                            {"BaseAddressPrefixFilters", "/configuration/system.serviceModel/serviceHostingEnvironment/baseAddressPrefixFilters/add/@prefix"},
                                                            {"CommonOperationsPath", "/configuration/system.serviceModel/services/service[@name='RenmeVio.Framework.SharedServices.CommonOperations']/endpoint[@bindingConfiguration='CommonOperationsTransportSecurityBinding']/@address"},
                                                            {"CommonOperationsBehaviorsCertificate", "/configuration/system.serviceModel/behaviors/serviceBehaviors/behavior[@name='CommonOperationsBehaviors']/serviceCredentials/serviceCertificate/@findValue"},
                                                            {"CommonOperationsBehaviorsCertificateStoreLocation", "/configuration/system.serviceModel/behaviors/serviceBehaviors/behavior[@name='CommonOperationsBehaviors']/serviceCredentials/serviceCertificate/@storeLocation"},
                                                            {"CommonOperationsBehaviorsCertificateStoreName", "/configuration/system.serviceModel/behaviors/serviceBehaviors/behavior[@name='CommonOperationsBehaviors']/serviceCredentials/serviceCertificate/@storeName"},
                                                            {"CommonOperationsBehaviorsCertificateX509FindType", "/configuration/system.serviceModel/behaviors/serviceBehaviors/behavior[@name='CommonOperationsBehaviors']/serviceCredentials/serviceCertificate/@x509FindType"}

                                                            };

    /// <summary>
    /// The keys in this map become XSLT parameter names in GenerateConfig, so a key affects the
    /// output only if the stylesheet declares a parameter with that exact name.
    /// </summary>
    public static void WriteFile()
    {
      SqlServerOptions dbOptions = Selection.DBInstaller.Options as SqlServerOptions;
     
      Dictionary<string, string> values = new Dictionary<string, string>();

      
      // connectionString is added only when the installer options are SqlServerOptions; for any
      // other options the key is left out of the map.
      if(dbOptions != null)
        values["connectionString"] =  dbOptions.BuildConnectionString();

      // Runs before passwordHashKey is read below, so the value handed to the transform is a valid
      // hex key.
      EnsureMachineKeyValid();

      string root = Selection.ApplicationRoot;

      // Adds a trailing slash when missing: "/app" becomes "/app/", and "/app/" is kept as it is.
      values["applicationRoot"] = root.EndsWith("/") ? root : root + "/";
      values["maxRequestLength"] = Selection.MaxRequestLength;
      values["ep4CompatibilityOptions"] = Selection.Ep4CompatibilityOptions;
      values["customizationOptions"] = Selection.CustomizationOptions;
      values["useActualCompletionDateForDependencies"] = Selection.UseActualCompletionDateForDependencies;
      values["useRichActivityName"] = Selection.UseRichActivityName;
      values["sessionStateMode"] = Selection.SessionStateMode;
      values["sessionStateConnString"] = Selection.SessionStateConnString;
      values["sessionStateCookieless"] = Selection.SessionStateCookieless;
      values["sessionStateTimeout"] = Selection.SessionStateTimeout;
      values["sessionStateServerConnString"] = Selection.SessionStateServerConnString;
      values["directoryStorage"] = Selection.DirectoryStorage;
      values["authenticationMode"] = Selection.AuthenticationMode;
      values["attachmentSaveMode"] = Selection.AttachmentSaveMode.ToString();
      values["passwordHashKey"] = Selection.PasswordHashKey;
      values["publicKey"] = Selection.PublicKey;
      values["secretKey"] = Selection.SecretKey;
      values["prefix"] = Selection.Prefix;
      values["bucketForStorageFileInAmazonS3"] = Selection.BucketForStorageFileInAmazonS3;
      values["userServicePath"] = Selection.UserServicePath;
      values["activityServicePath"] = Selection.ActivityServicePath;
      values["projectServicePath"] = Selection.ProjectServicePath;
      values["accountsControlServicePath"] = Selection.AccountsControlServicePath;
      values["apiCommonOperationServicePath"] = Selection.APICommonOperationServicePath;
      values["baseAddressPrefixFilters"] = Selection.BaseAddressPrefixFilters;
      // bool.ToString gives "True" or "False", which is lower-cased to "true" or "false".
      values["isHosted"] = Selection.IsHosted.ToString().ToLower();
      values["alias"] = Selection.VirtualFolderName;
      values["attachmentsSpace"] = Selection.AttachmentsSpace;
      values["commonOperationsPath"] = Selection.CommonOperationsPath;
      values["commonOperationsBehaviorsCertificate"] = Selection.CommonOperationsBehaviorsCertificate;
      values["commonOperationsBehaviorsCertificateStoreLocation"] = Selection.CommonOperationsBehaviorsCertificateStoreLocation;
      values["commonOperationsBehaviorsCertificateStoreName"] = Selection.CommonOperationsBehaviorsCertificateStoreName;
      values["commonOperationsBehaviorsCertificateX509FindType"] = Selection.CommonOperationsBehaviorsCertificateX509FindType;

      // Silent installs override the session values copied above. This is the only place
      // sharedServicesBaseAddress is set. It is AppRoot with every "http:" replaced by "https:",
      // followed by "/SharedServices.svc".
      if (SilentHelper.SilentMode)
      {
        values["sharedServicesBaseAddress"] = SilentHelper.AppRoot.Replace("http:","https:") + "/SharedServices.svc";
        values["sessionStateMode"] = SilentHelper.SessionMode;
        values["sessionStateConnString"] = SilentHelper.SessionSQLConnectionString;
        // A new database gets an attachmentsSpace of "100" in place of the value taken from
        // Selection.
        if (SilentHelper.DBInstallType == SilentHelper.DBType.NewDB)
        {
          values["attachmentsSpace"] = "100";
        }
      }
      GenerateConfig(values);
    }

    /// <summary>
    /// A missing file or directory, or XML that fails to parse, is ignored and leaves Selection
    /// untouched, because the whole document is opened and parsed before any lookup. Other
    /// exceptions, such as a map key with no matching Selection property, propagate to the caller.
    /// </summary>
    public static void LoadOldConfig()
    {
      FileStream fs = null;
      try
      {
        fs = new FileStream(Selection.InstallDir + "\\web.config", FileMode.Open);
        
        XPathDocument xpDoc = new XPathDocument(fs);
        XPathNavigator navigator = xpDoc.CreateNavigator();

        foreach (KeyValuePair<string, string> pair in WebConfigValues)
        {
          // A path that matches nothing is skipped, so the Selection property keeps its current
          // value.
          XPathNavigator node = navigator.SelectSingleNode(pair.Value);

          if (node != null)
          {
            MethodInfo method = typeof(Selection).GetProperty(pair.Key.Split('#')[0]).GetSetMethod();
            // InnerXml passes the node's content as markup text, so an element with children, such
            // as the Customization section, is stored as raw XML.
            method.Invoke(null, new object[] { node.InnerXml });
          }
        }
      }
      catch (FileNotFoundException) { } //it's a new install. Simply, ignoring it.
      catch (DirectoryNotFoundException) { } //new install, directory not created yet.
      catch (XmlException) { }
      finally
      {
        // Runs on every path, including the ignored exceptions, so the file handle is released
        // before GenerateConfig later deletes and replaces the file.
        if(fs != null)
        {
          fs.Close();
          fs.Dispose();
        }
      }
    }

    /// <summary>
    /// Each map entry becomes a parameter with an empty namespace URI, which matches the
    /// stylesheet's top-level parameters by name only.
    /// </summary>
    public static void GenerateConfig(Dictionary<string, string> configValues)
    {
      XsltArgumentList xslargs = new XsltArgumentList();
      foreach (KeyValuePair<string, string> pair in configValues)
      {
        xslargs.AddParam(pair.Key, "", pair.Value);
      }

      using (XmlReader xsltReader = XmlReader.Create(Resourcer.GetStreamResource("ConfigTransform.xslt")))
      {
        XslCompiledTransform transform = new XslCompiledTransform();
        transform.Load(xsltReader);

        string configFile = Selection.InstallDir + "\\web.config";
        using (XmlReader reader = XmlReader.Create(configFile))
        {
          // Output goes to a side file because web.config is still open in reader. Only after all
          // three streams are closed is the original deleted and the side file renamed into its
          // place.
          FileStream fs = new FileStream(Selection.InstallDir + "\\web.config.transformed", FileMode.Create);
          transform.Transform(reader, xslargs, fs);
          xsltReader.Close();
          fs.Close();
          reader.Close();

          File.Delete(Selection.InstallDir + "\\web.config");
          File.Move(Selection.InstallDir + "\\web.config.transformed", Selection.InstallDir + "\\web.config");

        }
      }
    }
    
    /// <summary>
    /// A key counts as valid when each character pair read by HexToByte parses as hex. A null or
    /// empty key, or one with a non-hex pair, is replaced. An odd final character is never read, so
    /// "abc" passes on its first pair "ab".
    /// </summary>
    public static void EnsureMachineKeyValid()
    {
      if (String.IsNullOrEmpty(Selection.PasswordHashKey))
      {
        GenerateNewMachineKey();
      }
      else
      {
        try
        {
          HexToByte(Selection.PasswordHashKey);
        }
        catch (FormatException)
        {
          GenerateNewMachineKey();
          return;
        }
      }
    }

    /// <summary>
    /// Converts two characters at a time from the start: "0AFF" gives bytes 0x0A and 0xFF. The
    /// length is halved, so an odd final character is ignored. Convert.ToByte with base 16 throws
    /// FormatException on a non-hex pair.
    /// </summary>
    public static byte[] HexToByte(string hexString)
    {
      byte[] returnBytes = new byte[hexString.Length / 2];
      for (int i = 0; i < returnBytes.Length; i++)
        returnBytes[i] = Convert.ToByte(hexString.Substring(i * 2, 2), 16);
      return returnBytes;
    }
  
    /// <summary>
    /// Each GUID in "N" format is 32 hex digits, so the new key is 64 hex characters and always
    /// passes HexToByte.
    /// </summary>
    public static void GenerateNewMachineKey()
    {
      Guid key1 = Guid.NewGuid();
      Selection.PasswordHashKey = key1.ToString("N") + Guid.NewGuid().ToString("N");
    }
  }
}

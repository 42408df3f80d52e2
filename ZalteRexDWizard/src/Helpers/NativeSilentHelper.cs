/*
 * Takes the parameters of a silent install driven from code and copies them into SilentHelper and
 * Selection. A caller can first use CheckParameters, which throws when a name required for the
 * chosen InstallType is absent. AddParametersToSelection then turns silent mode on and copies each
 * value that is present. The static fields keep the install type, the native silent flag and a
 * connection string for later readers such as WizardHelper. Values are cast straight from object,
 * so each one must already have the type the code expects.
 */
using System;
using System.Collections.Generic;
using RenmeVio.ZalteRex.Service.Enums;

namespace ZalteRex.DWizard.Helpers
{
  public class NativeSilentHelper
  {
    static bool _nativeSilentMode = false;
    public static bool NativeSilentMode
    {
      get { return _nativeSilentMode; }
      set { _nativeSilentMode = value; }
    }

    static InstallType _NativeInstallType;
    public static InstallType NativeInstallType
    {
      get { return _NativeInstallType; }
      set { _NativeInstallType = value; }
    }
    
    static string _DBConnectionString = string.Empty;
    public static string DBConnectionString
    {
      get { return _DBConnectionString; }
      set { _DBConnectionString = value; }
    }
  
    /// <summary>
    /// Chooses which parameter groups are required and copied; All covers both the database group
    /// and the web application group.
    /// </summary>
    public enum InstallType
    {
      All,
      DatabaseOnly,
      WebAppOnly
    }

    /// <summary>
    /// Builds a new list of required names on each call: DatabaseOnly gives DBInstallType,
    /// WebAppOnly gives RootDir and Alias, and All gives all three in that order.
    /// </summary>
    public static List<string> GetSilentInstallParameters(InstallType type)
    {
      List<string> param = new List<string>();
      if (type == InstallType.All || type == InstallType.DatabaseOnly)
      {
        param.Add("DBInstallType");
      }


      if (type == InstallType.All || type == InstallType.WebAppOnly)
      {
        param.Add("RootDir");
        param.Add("Alias");
      }
      return param;
    }

    /// <summary>
    /// Stops at the first missing name, so only that name is reported. Only presence is checked, so
    /// a key that maps to null still passes.
    /// </summary>
    public static void CheckParameters(Dictionary<string,object> parameters, InstallType type)
    {
      List<string> param = GetSilentInstallParameters(type);
      foreach (string paramName in param)
      {
        if (!parameters.ContainsKey(paramName))
        {
          throw new InvalidOperationException(string.Format("Parameter {0} not found.", paramName));
        }
      }
    }

    /// <summary>
    /// The flags are set before any parsing or casting, so a failure part way through leaves silent
    /// mode on and keeps the values already copied.
    /// </summary>
    public static void AddParametersToSelection(Dictionary<string, object> parameters, InstallType type)
    {
      _NativeInstallType = type;
      
      _nativeSilentMode = true;
      SilentHelper.SilentMode = true;

      if (parameters.ContainsKey("DBConnectionString"))
      {
        _DBConnectionString = (string)parameters["DBConnectionString"];
      }


      if (parameters.ContainsKey("DBInstallType"))
        SilentHelper.DBInstallType = (SilentHelper.DBType)Enum.Parse(typeof (SilentHelper.DBType), (string) parameters["DBInstallType"], true);

      if (type == InstallType.All || type == InstallType.WebAppOnly)
      {
        // RootDir and Alias are read without a presence check, which relies on CheckParameters
        // having required them for All and WebAppOnly.
        SilentHelper.RootDir = (string)parameters["RootDir"];
        SilentHelper.Alias = (string)parameters["Alias"];
        // SiteNumber must be a boxed int and TrialLicense a boxed bool; a string such as "1"
        // throws InvalidCastException when unboxed.
        if (parameters.ContainsKey("SiteNumber")) SilentHelper.WebSiteNumber = (int)parameters["SiteNumber"];
        
        if (parameters.ContainsKey("ParentFolder")) SilentHelper.ParentVirtualFolder = (string)parameters["ParentFolder"];
        
        if (parameters.ContainsKey("AppRoot")) SilentHelper.AppRoot = (string)parameters["AppRoot"];
        if (parameters.ContainsKey("AppPool")) SilentHelper.AppPool = (string)parameters["AppPool"];
        if (parameters.ContainsKey("PrivateKey")) SilentHelper.PrivateKeyFilePath = (string)parameters["PrivateKey"];
        if (parameters.ContainsKey("TrialLicense")) SilentHelper.InstallTrialLicense = (bool)parameters["TrialLicense"];

        if (parameters.ContainsKey("SessionStateMode"))
        {
          SilentHelper.SessionMode = (string)parameters["SessionStateMode"];
          Selection.SessionStateMode = (string)parameters["SessionStateMode"];
        }
        if (parameters.ContainsKey("SessionStateConnString"))
        {
          SilentHelper.SessionSQLConnectionString = (string)parameters["SessionStateConnString"];
          Selection.SessionStateConnString = (string)parameters["SessionStateConnString"];
        }
        if (parameters.ContainsKey("SessionStateCookieless"))
          Selection.SessionStateCookieless = (string) parameters["SessionStateCookieless"];
        if (parameters.ContainsKey("SessionStateTimeout"))
          Selection.SessionStateTimeout = (string) parameters["SessionStateTimeout"];

        if(parameters.ContainsKey("AttachmentSaveMode"))
        {
          Selection.AttachmentSaveMode = (AttachmentSaveModeID)parameters["AttachmentSaveMode"];
        }
        
        // The attachment folder is taken only when the save mode is File or HashedFile, whether
        // that mode was just set above or was already on Selection.
        if(Selection.AttachmentSaveMode == AttachmentSaveModeID.File || Selection.AttachmentSaveMode == AttachmentSaveModeID.HashedFile)
        {
          if (parameters.ContainsKey("AttachmentFolder"))
          {
            Selection.DirectoryStorage = (string)parameters["AttachmentFolder"];
          }
        }
      }

      // Admin e-mail and notification settings are copied only for a full install.
      if (type == InstallType.All)
      {

        if (parameters.ContainsKey("UserEmail"))
        {
          SilentHelper.UserEMail = (string) parameters["UserEmail"];
          Selection.AdminEmail = (string)parameters["UserEmail"];
        }
        if (parameters.ContainsKey("NotifServer"))
          SilentHelper.NotifServer = (string)parameters["NotifServer"];
        if (parameters.ContainsKey("NotifUser"))
          SilentHelper.NotifUser = (string)parameters["NotifUser"];
        if (parameters.ContainsKey("NotifPassword"))
          SilentHelper.NotifPassword = (string)parameters["NotifPassword"];
        if (parameters.ContainsKey("NotifFromName"))
          SilentHelper.NotifFromName = (string)parameters["NotifFromName"];
        if (parameters.ContainsKey("NotifFromEMail"))
          SilentHelper.NotifFromEMail = (string) parameters["NotifFromEMail"];
      }

      // InstallMode is read for every install type and parsed without regard to case, like
      // DBInstallType.
      if (parameters.ContainsKey("InstallMode"))
        SilentHelper.EPInstallMode =
          (SilentHelper.InstallMode) Enum.Parse(typeof(SilentHelper.InstallMode), (string)parameters["InstallMode"], true);
    }
  }
}

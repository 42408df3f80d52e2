/*
 * Checks the selected database against the installer's target version and reads existing mail
 * notification settings into Selection. Both methods work through the static Selection state, so
 * the database installer, its options and the database mode must be chosen first. CheckDBVersion
 * calls Selection.ResetDBVersion before reading the database's version, then either walks the
 * upgrade chain or requires an existing clean-mode database to already be current.
 */
using System;
using System.Windows.Forms;
using System.Data;
using System.Security.Principal;
using Microsoft.Win32;
using ICSharpCode.SharpZipLib.Zip;
using RenmeVio;
using RenmeVio.ZalteRex.Service;
using RenmeVio.ZalteRex.Licensing;
using System.DirectoryServices;
using Microsoft.Win32.SafeHandles;

using ZalteRex.DWizard.Database;
using ZalteRex.DWizard.Helpers;
using ZalteRex.DWizard.Helpers.Database;

namespace ZalteRex.DWizard.Helpers.Database
{
    internal static class DatabaseHelper
    {

        public static bool CheckDBVersion()
        {
            Selection.ResetDBVersion();
            if (Selection.DBMode == DBMode.Upgrade)
            {
                // For an upgrade, the loop walks the upgrade chain one step at a time: each
                // CheckUpgradeStep call gives the version the next step reaches. For example, a
                // database at version A whose step leads to B, and whose step from B leads to
                // LastVersion, passes. If any step returns a version not above the current one,
                // the chain is broken and the check fails; this strict increase also guarantees
                // the loop ends.
                if (Selection.DBVersion == Installer.LastVersion)
                {
                    //Already upgraded
                    return true;
                }
                var step = Selection.DBVersion;
                while (true)
                {
                    VersionEnum newVersion = Selection.DBInstaller.CheckUpgradeStep(step);
                    if (newVersion == Installer.LastVersion)
                    {
                        break;
                    }
                    if (newVersion <= step)
                    {
                        MessageBox.Show(String.Format("The database selected has '{0}' version that can not be upgraded using this installer", Selection.DBVersion.ToString()),
                            "ZalteRex .NET Deployment Wizard", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        return false;
                    }
                    step = newVersion;
                }
            }
            else if (Selection.DBMode == DBMode.Clean)
            {
                // The exact-type comparison means only SqlServerInstaller itself is checked, not
                // subclasses. A reused existing database in clean mode must already be at
                // LastVersion; modes other than Upgrade and Clean always pass.
                if (Selection.DBInstaller.GetType().Equals(typeof(SqlServerInstaller)) &&
                    ((SqlServerOptions)(Selection.DBInstaller.Options)).UseExistingDatabase &&
                    Selection.DBVersion != Installer.LastVersion)
                {
                    MessageBox.Show("The database selected is not a valid current version database",
                            "ZalteRex .NET Deployment Wizard", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return false;
                }
            }
            return true;
        }

        public static void TryLoadNotificationSettings(SqlServerOptions options)
        {
            try
            {
                // Only the first row of TT_Options is read; an empty table leaves Selection
                // unchanged.
                System.Data.DataTable table = SqlHelper.ExecuteDataTable(options,
                    "SELECT * FROM TT_Options");

                if (table.Rows.Count == 0)
                    return;

                DataRow row = table.Rows[0];

                // The presence of the EnableNotifications column selects between two column
                // layouts. In the other layout, notifications count as enabled when a server name
                // is stored. In both layouts, SMTP authentication is turned on only when a user
                // name is present.
                if (table.Columns.Contains("EnableNotifications"))
                {
                    Selection.NotificationsEnabled = Convert.ToBoolean(row["EnableNotifications"]);
                    Selection.NotificationsPerformSMTP = !string.IsNullOrEmpty(row["SmtpUserName"].ToString());
                    Selection.NotificationsEmailUser = row["SmtpUserName"].ToString();
                    Selection.NotificationsEmailPassword = row["SmtpPassword"].ToString();
                    Selection.NotificationsEmailServer = row["SmtpServer"].ToString();
                    Selection.NotificationsFromName = row["MailFromName"].ToString();
                    Selection.NotificationsFromAddress = row["MailFromAddress"].ToString();
                }
                else
                {
                    Selection.NotificationsEnabled = !string.IsNullOrEmpty(row["EmailServer"].ToString());
                    Selection.NotificationsPerformSMTP = !string.IsNullOrEmpty(row["EmailAccount"].ToString());
                    Selection.NotificationsEmailUser = row["EmailAccount"].ToString();
                    Selection.NotificationsEmailPassword = row["EmailPassword"].ToString();
                    Selection.NotificationsEmailServer = row["EmailServer"].ToString();
                    Selection.NotificationsFromName = row["FromName"].ToString();
                    Selection.NotificationsFromAddress = row["FromAddress"].ToString();
                }
            }
            catch
            {
            }
        }

    }
}

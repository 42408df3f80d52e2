/*
 * Copies users from an EP4 database into the current User entity, one source row at a time, and
 * records in UserIDMatch which new ID each old UserID became. Each row has its email checked
 * against existing users and its role and customer mapped to new IDs. It is then either written
 * over user 1 or inserted, and a separate SQL update sets its password. Roles must be imported
 * first, since every row reads RoleImport.RoleIDMatch.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using LogicSoftware.Framework.Common.Configuration.Entity;
using LogicSoftware.Framework.Common.Configuration;
using LogicSoftware.Framework.Service;
using LogicSoftware.Framework.DataAccess;
using ZalteRex.DWizard.Helpers.Database;

namespace ZalteRex.DWizard.EP4Upgrade
{
    public static class UserImport
    {
        /// <summary>
        /// Maps old EP4 UserID to new UserID. It is static and filled with Add, so it lives for the
        /// whole process, and an old ID that is already present makes Add throw.
        /// </summary>
        private static Dictionary<int, int> userIDMatch = new Dictionary<int, int>();
        public static Dictionary<int, int> UserIDMatch
        {
            get { return userIDMatch; }
        }

        public static void ImportUsers(SqlConnection ep4DBConnection)
        {
            // Runs once per row of the query below. The same filter dictionary serves first as a
            // search filter and then, after Clear, as the field set for the update or insert.
            UpgraderHelper.RunEntityImportDelegate cl =
                delegate(DataRow row)
                {
                    Dictionary<string, object> filter = new Dictionary<string, object>();

                    string email = row["Email"].ToString();
                    filter.Add("b_User_Email_Equal", email);
                    DataTable dt = CommonOperationsService.Select(EntityClassesConfiguration.Instance["User"], filter).Tables[0];
                    // Any existing user with the same email triggers a replacement: the imported
                    // user gets a fresh GUID string as email, and the warning names only the first
                    // match.
                    if (dt.Rows.Count > 0)
                    {
                        email = Guid.NewGuid().ToString();
                        EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning,
                            string.Format("An email '{0}' for user '{1}' matches existing email for '{2}'. The email has been changed to '{3}'. Please remember to set it to correct value",
                            row["Email"], row["DisplayName"], dt.Rows[0]["User_Name"], email));
                    }
                    int oldId = Convert.ToInt32(row["UserID"]);
                    filter.Clear();
                    filter.Add("CurrentUserID", 1);
                    // The indexer throws when the old role has no entry, so a user whose role was
                    // not imported stops the row here.
                    filter.Add("User_RoleID", RoleImport.RoleIDMatch[Convert.ToInt32(row["RoleID"])]);
                    filter.Add("User_Login", ServiceUtility.CorrectParameterValue(row["UserName"]));
                    filter.Add("User_Name", ServiceUtility.CorrectParameterValue(row["DisplayName"]));
                    if (!Convert.IsDBNull(row["CustomerID"]))
                    {
                        int customerId = Convert.ToInt32(row["CustomerID"]);
                        // A customer that was not imported is dropped without a message, leaving
                        // the user with no customer link; a NULL CustomerID does the same.
                        if (CustomerImport.CustomerIDMatch.ContainsKey(customerId))
                        {
                            filter.Add("User_CustomerID", CustomerImport.CustomerIDMatch[customerId]);
                        }
                    }
                    filter.Add("User_EMail", email);
                    filter.Add("User_Enabled", ServiceUtility.CorrectParameterValue(row["Enabled"]));
                    filter.Add("User_HourlyRate", ServiceUtility.CorrectParameterValue(row["HourlyRate"]));
                    filter.Add("User_ShowCompletedTasks", ServiceUtility.CorrectParameterValue(row["ShowCompletedTasks"]));
                    filter.Add("User_ShowCompletedProjects", ServiceUtility.CorrectParameterValue(row["ShowCompletePjs"]));
                    filter.Add("User_ShowAvatars", false);
                    filter.Add("User_CanLogin", true);
                    // Old user 1 is not inserted but written over the existing user 1, so its ID
                    // maps to itself.
                    if (oldId == 1)
                    {
                        filter.Add("User_UserID", 1);
                        filter.Remove("User_Password");
                        CommonOperationsService.Update(EntityClassesConfiguration.Instance["User"], filter, null);
                        // The password becomes the encrypted login name, set by a direct UPDATE
                        // after the entity call; for example login "admin" gets Encrypt("admin").
                        string encryptedPassword = SqlServerInstaller.Encrypt(row["UserName"].ToString());
                        SqlDataGateway.ExecuteNonQuery(new SqlQuery("UPDATE TT_Users SET Password = @pwd WHERE UserID = @ID",
                                UpgraderHelper.GenerateParameterList("pwd", encryptedPassword, "ID", 1)));
                        userIDMatch.Add(1, 1);
                    }
                    else
                    {
                        int newId = CommonOperationsService.Insert(EntityClassesConfiguration.Instance["User"], filter);
                        string encryptedPassword = SqlServerInstaller.Encrypt(row["UserName"].ToString());
                        SqlDataGateway.ExecuteNonQuery(new SqlQuery("UPDATE TT_Users SET Password = @pwd WHERE UserID = @ID",
                                UpgraderHelper.GenerateParameterList("pwd", encryptedPassword, "ID", newId)));

                        userIDMatch.Add(oldId, newId);
                    }
                };
            // The subquery keeps only the TT_UserOps row with the lowest OptionID for each user,
            // so a user with several option rows is imported once.
            UpgraderHelper.RunEntityImport(ep4DBConnection, "SELECT * FROM TT_Users, TT_UserOps WHERE TT_Users.UserID = TT_UserOps.UserID " +
                "AND TT_UserOps.OptionID = (SELECT MIN(OptionID) FROM TT_UserOps WHERE TT_Users.UserID = TT_UserOps.UserID)", 
                "User", "DisplayName", null, cl);
        }
    }
}

/*
 * Builds a map from each issue type number in the source database's DD_BugTypes table to an
 * IssueType ID in the target system. It reuses a target issue type whose name matches and inserts
 * one otherwise. ImportIssueTypes passes a per-row delegate to UpgraderHelper.RunEntityImport, and
 * that delegate fills the static issueTypeIDMatch map exposed by IssueTypeIDMatch, so the map is
 * complete only after the import has run.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Data;
using LogicSoftware.Framework.Service;
using LogicSoftware.Framework.Common.Configuration;

namespace ZalteRex.DWizard.EP4Upgrade
{
    public static class IssueTypeImport
    {
        /// <summary>
        /// Keyed by the source row's Number and never cleared, so a Number that reaches Add twice
        /// throws ArgumentException.
        /// </summary>
        private static Dictionary<int, int> issueTypeIDMatch = new Dictionary<int, int>();

        public static Dictionary<int, int> IssueTypeIDMatch
        {
            get
            {
                return issueTypeIDMatch;
            }
        }

        public static void ImportIssueTypes(SqlConnection ep4DBConnection)
        {
            UpgraderHelper.RunEntityImport(ep4DBConnection, "SELECT * FROM DD_BugTypes", "Issue Type", "Name", null,
               delegate(DataRow row)
               {
                   #region Code block
                   Dictionary<string, object> oldParams = new Dictionary<string, object>();
                   oldParams.Add("b_IssueType_Name_Equal", ServiceUtility.CorrectParameterValue(row["Name"]));
                   DataTable issueType = CommonOperationsService.Select(EntityClassesConfiguration.Instance["IssueType"], oldParams).Tables[0];

                   // When several target issue types share the name, the first returned row
                   // supplies the ID.
                   if (issueType.Rows.Count > 0)
                   {
                       issueTypeIDMatch.Add(Convert.ToInt32(row["Number"]), Convert.ToInt32(issueType.Rows[0]["IssueType_IssueTypeID"]));
                   }
                   else
                   {
                       oldParams.Clear();
                       oldParams.Add("CurrentUserID", 1);
                       oldParams.Add("IssueType_Name", ServiceUtility.CorrectParameterValue(row["Name"]));
                       int IssueTypeID = CommonOperationsService.Insert(EntityClassesConfiguration.Instance["IssueType"], oldParams);
                       issueTypeIDMatch.Add(Convert.ToInt32(row["Number"]), IssueTypeID);
                   }
                   #endregion
               }
            );
        }
    }
}

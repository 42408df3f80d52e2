/*
 * Copies EP4 time entries from TT_EntryLog, mapping each entry's task and user through
 * TaskImport.TaskIDMatch and UserImport.UserIDMatch, so both imports must run first. The per-row
 * delegate t builds the insert parameters. ImportTimeEntries hands t to
 * UpgraderHelper.RunEntityImport with null in place of a table delegate.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using LogicSoftware.Framework.Service;
using LogicSoftware.Framework.Common.Configuration;
using LogicSoftware.Framework.Service.DataAccess;
using LogicSoftware.Framework.Service.BusinessEntities;
using LogicSoftware.Framework.Service.Configuration;


namespace ZalteRex.DWizard.EP4Upgrade
{
    public static class TimeEntryImport
    {
        private static UpgraderHelper.RunEntityImportDelegate t = delegate(DataRow row)
        {
            Dictionary<string, object> paramsDict = new Dictionary<string, object>();
            paramsDict.Add("TimeEntry_EntryDate", ServiceUtility.CorrectParameterValue(row["EntryDate"]));
            paramsDict.Add("TimeEntry_Duration", ServiceUtility.CorrectParameterValue(row["Duration"]));
            paramsDict.Add("TimeEntry_Billable", ServiceUtility.CorrectParameterValue(row["Billable"]));
            // Whether CorrectParameterValue yields null or DBNull for a missing EP4 value, the
            // entry is stored as non-billable.
            if (paramsDict["TimeEntry_Billable"] == null || paramsDict["TimeEntry_Billable"].Equals(DBNull.Value))
                paramsDict["TimeEntry_Billable"] = false;
            int ti;
            // An unmapped task or user throws; neither ID has a fallback value.
            if (!TaskImport.TaskIDMatch.TryGetValue(Convert.ToInt32(row["TaskID"]), out ti))
            {
                throw new System.InvalidOperationException(
                    String.Format("There's no task ID={0} found, probably it have not been imported due to errors.", row["TaskID"]));
            }
            paramsDict.Add("TimeEntry_TaskID", ti);
            int ui;
            if (!UserImport.UserIDMatch.TryGetValue(Convert.ToInt32(row["UserID"]), out ui))
            {
                throw new System.InvalidOperationException(
                    String.Format("There's no user ID={0} found, probably it have not been imported due to errors.", row["UserID"]));
            }
            paramsDict.Add("TimeEntry_UserID", ui);
            // The entry's own user is also the acting user for the insert.
            paramsDict.Add("CurrentUserID", ui);
            string relatedTo = row["Description"].ToString(); ;
            // Descriptions over 4000 characters keep their first 3999, the same limit that
            // TaskImport applies to task descriptions.
            if (relatedTo.Length > 4000) relatedTo = relatedTo.Substring(0, 3999);
            paramsDict.Add("TimeEntry_Description", relatedTo);
            paramsDict.Add("IsChangedTaskProgress", false);
            CommonOperationsService.Insert(
                EntityClassesConfiguration.Instance["TimeEntry"], paramsDict);
        };

        public static void ImportTimeEntries(SqlConnection ep4DBConnection)
        {
            UpgraderHelper.RunEntityImport(ep4DBConnection,
                @"SELECT * FROM TT_EntryLog",
                "TimeEntry", "Description", null, t);
        }
    }
}

/*
 * Copies each EP4 event from TT_Events into the new database, mapping its creator and its
 * assignees through UserImport.UserIDMatch. For every event, a second query on the same connection
 * reads TT_EventAssignees, and the mapped IDs are passed with the event fields in one Insert call.
 * UserImport has to run beforehand, because creator and assignee IDs are looked up with the
 * indexer and have no fallback.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using LogicSoftware.Framework.Service;
using LogicSoftware.Framework.Service.BusinessEntities.Controls.Filters;
using LogicSoftware.Framework.Common.Configuration;
using LogicSoftware.Framework.Service.DataAccess;
using LogicSoftware.Framework.Service.BusinessEntities;
using LogicSoftware.Framework.Service.Configuration;
using LogicSoftware.ZalteRex.Service.Enums;
using LogicSoftware.ZalteRex.Service.Project;
using LogicSoftware.ZalteRex.Service.Task;


namespace ZalteRex.DWizard.EP4Upgrade
{
    public static class EventImport
    { 
        /// <summary>
        /// Transferes all events of EP4 into EP DB.
        /// </summary>
        /// <param name="ep4DBConnection">EP4 database connection</param>
        public static void ImportEvents(SqlConnection ep4DBConnection)
        {
            UpgraderHelper.RunEntityImport(
                ep4DBConnection, @"SELECT * FROM TT_Events",
                "Event", "Title", null,
                delegate(DataRow row)
                {
                    // The mapped creator is both the acting user and the stored creator of the
                    // event.
                    int cb = UserImport.UserIDMatch[Convert.ToInt32(row["CreatorID"])];
                    Dictionary<string, object> hi = new Dictionary<string, object>();
                    hi.Add("CurrentUserID", cb);
                    hi.Add("Event_Name", ServiceUtility.CorrectParameterValue(row["Title"]));
                    hi.Add("Event_StartDate", ServiceUtility.CorrectParameterValue(row["StartDate"]));
                    hi.Add("Event_EndDate", ServiceUtility.CorrectParameterValue(row["EstCompletionDate"]));
                    hi.Add("Event_CreatorID", cb);
                    hi.Add("Event_Description", ServiceUtility.CorrectParameterValue(row["Description"]));
                    // Filling assignees
                    List<int> ai = new List<int>();
                    DataSet ds = new DataSet();
                    // Parameterized by the current row's EventID, so each event issues its own
                    // query. An event with no assignee rows gets an empty list.
                    SqlDataAdapter assigneeAdapter = new SqlDataAdapter("SELECT * FROM TT_EventAssignees WHERE EventID = @EventID", ep4DBConnection);
                    assigneeAdapter.SelectCommand.Parameters.AddWithValue("@EventID", row["EventID"]);
                    assigneeAdapter.Fill(ds);
                    foreach (DataRow auRow in ds.Tables[0].Rows)
                    {
                        ai.Add(UserImport.UserIDMatch[Convert.ToInt32(auRow["UserID"])]);
                    }
                    // i_assignees holds new user IDs here, unlike TaskImport, which passes project
                    // member IDs.
                    hi.Add("i_assignees", ai);
                    CommonOperationsService.Insert(
                        EntityClassesConfiguration.Instance["Event"], hi);
                });
        }
    }
}

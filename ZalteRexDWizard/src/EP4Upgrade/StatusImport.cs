/*
 * Maps each row of the source DD_Statuses table to either a target ProjectStatus or a TaskStatus,
 * chosen by the row's StatusType. It reuses a status whose name already exists and inserts one
 * otherwise. ImportStatuses passes the per-row delegate to UpgraderHelper.RunEntityImport, and
 * that delegate fills two static maps: projectStatusIDMatch is keyed by the source Number, and
 * taskStatusIDMatch by task type times 1000 plus Number. Readers of ProjectStatusIDMatch and
 * TaskStatusIDMatch must use the matching key scheme, and they see complete maps only after the
 * import has run.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Data;
using LogicSoftware.Framework.Service;
using LogicSoftware.Framework.Common.Configuration;

namespace ZalteRex.DWizard.EP4Upgrade
{
    public static class StatusImport
    {
        private static Dictionary<int, int> projectStatusIDMatch = new Dictionary<int, int>();
        /// <summary>
        /// Composite key: a 'Bug' status with Number 5 becomes 2 * 1000 + 5 = 2005, and a 'Task'
        /// status with Number 5 becomes 1005. Equal Numbers under different task types therefore
        /// stay distinct, as long as Number is between 0 and 999.
        /// </summary>
        private static Dictionary<int, int> taskStatusIDMatch = new Dictionary<int, int>();

        public static Dictionary<int, int> ProjectStatusIDMatch
        {
            get
            {
                return projectStatusIDMatch;
            }
        }

        public static Dictionary<int, int> TaskStatusIDMatch
        {
            get
            {
                return taskStatusIDMatch;
            }
        }

        public static void ImportStatuses(SqlConnection ep4DBConnection)
        {
            UpgraderHelper.RunEntityImport(ep4DBConnection, "SELECT * FROM DD_Statuses", "Status", "Name", null,
                delegate(DataRow row)
                {
                    #region Code block
                    Dictionary<string, object> oldParams = new Dictionary<string, object>();
                    // The comparisons below are exact and case-sensitive, and only 'Project',
                    // 'Task', 'Bug' and 'Request' are accepted.
                    string sType = row["StatusType"].ToString();

                    if (sType == "Project")
                    {
                        oldParams.Add("b_ProjectStatus_Name_Equal", ServiceUtility.CorrectParameterValue(row["StatusName"]));
                        DataTable status = CommonOperationsService.Select(EntityClassesConfiguration.Instance["ProjectStatus"], oldParams).Tables[0];

                        // Project statuses match by name only and are keyed by the raw source
                        // Number.
                        if (status.Rows.Count > 0)
                        {
                            projectStatusIDMatch.Add(
                                Convert.ToInt32(row["Number"]),
                                Convert.ToInt32(status.Rows[0]["ProjectStatus_ProjectStatusID"])
                                );
                        }
                        else
                        {
                            oldParams.Clear();
                            oldParams.Add("CurrentUserID", 1);
                            oldParams.Add("ProjectStatus_Name", ServiceUtility.CorrectParameterValue(row["StatusName"]));
                            // TreatAsCompleted is copied only when a status is inserted, so a
                            // reused status keeps its own flag.
                            oldParams.Add("ProjectStatus_TreatAsCompleted", ServiceUtility.CorrectParameterValue(row["TreatAsCompleted"]));
                            int statusID = CommonOperationsService.Insert(EntityClassesConfiguration.Instance["ProjectStatus"], oldParams);

                            projectStatusIDMatch.Add(Convert.ToInt32(row["Number"]), statusID);
                        }
                    }
                    else
                    {
                        int taskType; //1-Task,2-Bug(Issue),3-Request
                        switch (sType)
                        {
                            case "Task": taskType = 1; break;
                            case "Bug": taskType = 2; break;
                            
                            case "Request": taskType = 3; break;
                            // Any other StatusType throws InvalidOperationException naming the
                            // type and the status, before any lookup or insert is made for that
                            // row.
                            default: throw new InvalidOperationException(
                                string.Format("Status type '{0}' for status '{1}' is not indentified", sType, row["StatusName"]));
                        }

                        oldParams.Add("b_TaskStatus_Name_Equal", ServiceUtility.CorrectParameterValue(row["StatusName"]));
                        // Task statuses match on both name and task type, so a 'Bug' status and a
                        // 'Task' status with the same name map to separate target rows.
                        oldParams.Add("b_TaskStatus_TaskTypeID_Equal", taskType);
                        DataTable status = CommonOperationsService.Select(EntityClassesConfiguration.Instance["TaskStatus"], oldParams).Tables[0];

                        if (status.Rows.Count > 0)
                        {
                            taskStatusIDMatch.Add(
                                taskType * 1000 + Convert.ToInt32(row["Number"]),
                                Convert.ToInt32(status.Rows[0]["TaskStatus_TaskStatusID"])
                                );
                        }
                        else
                        {
                            oldParams.Clear();
                            oldParams.Add("CurrentUserID", 1);
                            oldParams.Add("TaskStatus_Name", ServiceUtility.CorrectParameterValue(row["StatusName"]));
                            oldParams.Add("TaskStatus_TreatAsCompleted", ServiceUtility.CorrectParameterValue(row["TreatAsCompleted"]));
                            oldParams.Add("TaskStatus_TaskTypeID", taskType);
                            int statusID = CommonOperationsService.Insert(EntityClassesConfiguration.Instance["TaskStatus"], oldParams);

                            taskStatusIDMatch.Add(taskType * 1000 + Convert.ToInt32(row["Number"]), statusID);
                        }
                    }
                    #endregion
                }
                );
        }
    }
}

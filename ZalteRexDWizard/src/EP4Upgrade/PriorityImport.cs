/*
 * Matches each row of the source DD_Priorities table to a target Priority by its order value,
 * renaming an existing priority or inserting a new one. It records source Number to target
 * PriorityID in a static map exposed through PriorityIDMatch. ImportPriorities hands the per-row
 * delegate to UpgraderHelper.RunEntityImport, so anything reading PriorityIDMatch depends on that
 * run having finished.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Data;
using LogicSoftware.Framework.Service;
using LogicSoftware.Framework.Common.Configuration;

namespace ZalteRex.DWizard.EP4Upgrade
{
    public static class PriorityImport
    {
        private static Dictionary<int, int> priorityIDMatch = new Dictionary<int, int>();

        public static Dictionary<int, int> PriorityIDMatch
        {
            get
            {
                return priorityIDMatch;
            }
        }

        public static void ImportPriorities(SqlConnection ep4DBConnection)
        {
            UpgraderHelper.RunEntityImport(ep4DBConnection, "SELECT * FROM DD_Priorities", "Priority", "Name", null,
                delegate(DataRow row)
                {
                    #region Code block
                    Dictionary<string, object> oldParams = new Dictionary<string, object>();
                    // Unlike issue types, priorities are looked up by PriorityOrder equal to the
                    // source Number, not by name, so source Number 3 finds the target priority
                    // whose order is 3.
                    oldParams.Add("b_Priority_PriorityOrder_Equal", row["Number"]);
                    DataTable priority = CommonOperationsService.Select(EntityClassesConfiguration.Instance["Priority"], oldParams).Tables[0];

                    int number = Convert.ToInt32(row["Number"]);

                    if (priority.Rows.Count > 0)
                    {
                        priorityIDMatch.Add(number, Convert.ToInt32(priority.Rows[0]["Priority_PriorityID"]));

                        // A matched priority keeps its ID and order but takes the source row's
                        // name, overwriting the target's current name.
                        oldParams.Clear();
                        oldParams.Add("CurrentUserID", 1);
                        oldParams.Add("Priority_PriorityID", priority.Rows[0]["Priority_PriorityID"]);
                        oldParams.Add("Priority_Name", ServiceUtility.CorrectParameterValue(row["Name"]));
                        CommonOperationsService.Update(EntityClassesConfiguration.Instance["Priority"], oldParams, (Dictionary<string, object>)null);
                    }
                    else
                    {
                        oldParams.Clear();
                        oldParams.Add("CurrentUserID", 1);
                        oldParams.Add("Priority_Name", ServiceUtility.CorrectParameterValue(row["Name"]));
                        // The source Number is stored as the new priority's order, keeping the
                        // order-to-Number correspondence that the lookup above relies on.
                        oldParams.Add("Priority_PriorityOrder", ServiceUtility.CorrectParameterValue(number));
                        int PriorityID = CommonOperationsService.Insert(EntityClassesConfiguration.Instance["Priority"], oldParams);

                        priorityIDMatch.Add(number, PriorityID);
                    }

                    #endregion
                }
            );
        }
    }
}

/*
 * Moves EP4 tasks and task dependencies into the new database and keeps a map from each EP4 task
 * ID to its new task ID. ImportTasks first rearranges the loaded rows breadth-first so every
 * parent comes before its children. It then builds one insert parameter set per task from the maps
 * filled by the user, project, category, custom field, status, priority and issue type imports,
 * which therefore run before it. Unresolvable optional values fall back to defaults with a
 * warning, while a missing project throws. ImportTaskDepencencies and TimeEntryImport rely on
 * TaskIDMatch, so they run after ImportTasks.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using LogicSoftware.Framework.Service;
using LogicSoftware.Framework.Common;
using LogicSoftware.Framework.Common.Configuration;
using LogicSoftware.Framework.Service.DataAccess;
using LogicSoftware.Framework.Service.BusinessEntities;
using LogicSoftware.Framework.Service.BusinessEntities.Controls;
using LogicSoftware.Framework.Service.Configuration;
using LogicSoftware.ZalteRex.Service.Enums;
using LogicSoftware.ZalteRex.Service.Project;
using LogicSoftware.ZalteRex.Service.Task;


namespace ZalteRex.DWizard.EP4Upgrade
{
    public static class TaskImport
    {        
        /// <summary>
        /// Transferes all tasks of EP4 into EP DB.
        /// </summary>
        /// <param name="ep4DBConnection">EP4 database connection</param>
        public static void ImportTasks(SqlConnection ep4DBConnection)
        {
            // The table delegate returns the rows reordered parent-first. The row delegate relies
            // on that order when it looks up each parent in TaskIDMatch.
            UpgraderHelper.RunEntityImport(
                ep4DBConnection,
                @"SELECT * FROM TT_Tasks INNER JOIN TT_Categories ON TT_Tasks.CategoryID=TT_Categories.CategoryID ORDER BY ParentID, TaskID", 
                "Task", "Title",
                delegate(DataTable table)
                {
                    // Orphans are tasks pointing at a ParentID that does not exist in TT_Tasks.
                    // Their ParentID is reset to 0 only in the loaded table, not in the EP4
                    // database, so they become roots in the walk below.
                    DataTable missingParentTasks = new DataTable();
                    new SqlDataAdapter(
                        "SELECT * FROM TT_Tasks WHERE ParentID <> 0 AND ParentID NOT IN (SELECT TaskID FROM TT_Tasks)",
                        ep4DBConnection).Fill(missingParentTasks);
                    List<int> zal = new List<int>();
                    foreach (DataRow tRow in missingParentTasks.Rows)
                    {
                        EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning,
                            String.Format("The task '{0}' has no parent ID={1} defined, assuming no parent",
                            tRow["Title"], tRow["ParentID"]));
                        // RowFilter narrows the view to the orphan's TaskID, so DefaultView[0] is
                        // that row of the loaded table. The filter is replaced again before the
                        // walk.
                        table.DefaultView.RowFilter = String.Format("TaskID = {0}", tRow["TaskID"]);
                        table.DefaultView[0]["ParentID"] = 0;
                    }
                    // Clone copies the columns but no rows; rows are then appended in
                    // parent-before-child order.
                    DataTable orderedTable = table.Clone();
                    
                    Queue<DataRow> qr = new Queue<DataRow>();
                    // Breadth-first walk from the roots. Example: tasks 5 (parent 0), 7 (parent 5)
                    // and 9 (parent 7) come out as 5, 7, 9, whatever order the query returned them
                    // in.
                    table.DefaultView.RowFilter = "ParentID = 0";
                    foreach (DataRowView drv in table.DefaultView)
                    {
                        qr.Enqueue(drv.Row);
                    }

                    while (qr.Count > 0)
                    {
                        DataRow dr = qr.Dequeue();
                        // Rows.Add with ItemArray creates a new row from the values, because a
                        // DataRow cannot belong to two tables.
                        orderedTable.Rows.Add(dr.ItemArray);

                        // Each dequeued task's children are queued behind everything already
                        // waiting, so all tasks of one depth are written before any deeper ones.
                        table.DefaultView.RowFilter = String.Format("ParentID = {0}", dr["TaskID"]);
                        foreach (DataRowView drv in table.DefaultView)
                        {
                            qr.Enqueue(drv.Row);
                        }
                    }
                    // Rows never reached from a root are left out. Examples are two tasks that
                    // name each other as parent, or a task whose parent exists in TT_Tasks but was
                    // dropped by the category join. An exception is thrown instead of returning a
                    // partial tree.
                    if (orderedTable.Rows.Count != table.Rows.Count)
                    {
                        throw new InvalidOperationException(String.Format("Not all tasks are ordered, ordered {0} of {1}", 
                            orderedTable.Rows.Count, table.Rows.Count));
                    }
                    return orderedTable;
                },
                delegate(DataRow row)
                {
                    Dictionary<string, object> hi = new Dictionary<string, object>();
                    DataTable ti = new DataTable();
                    // Workflow rows for this task come in WflID order. The earliest row with
                    // Action 1, which the warning below calls the creation record, supplies the
                    // creator and the creation time.
                    SqlDataAdapter workflowAdapter = new SqlDataAdapter("SELECT * FROM TT_Workflow WHERE ObjectType = 3 AND ObjectID=@ObjectID ORDER BY WflID", ep4DBConnection);
                    workflowAdapter.SelectCommand.Parameters.AddWithValue("@ObjectID", row["TaskID"]);
                    workflowAdapter.Fill(ti);
                    // ct is the new ID of the acting user. It falls back to 1 when there are no
                    // workflow rows, no Action 1 row, or the EP4 user was not imported. ctime
                    // starts as the task's start date and is replaced by the workflow entry date
                    // when one is found.
                    int ct;
                    // Convert.ToDateTime throws on DBNull, so a task without a start date fails
                    // here.
                    DateTime ctime = Convert.ToDateTime(row["StartDate"]);

                    if (ti.Rows.Count < 1)
                    {
                        EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning, String.Format("Task '{0}' does not have workflow records; assuming that project creator is administrator", row["Title"]));
                        ct = 1;
                    }
                    else
                    {
                        ti.DefaultView.RowFilter = "Action = 1";
                        if (ti.DefaultView.Count < 1)
                        {
                            EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning, String.Format("Task '{0}' does not have 'creation' workflow record; assuming that project creator is administrator", row["Title"]));
                            ct = 1;
                        }
                        else
                        {
                            int cb = Convert.ToInt32(ti.DefaultView[0]["UserID"]);
                            if (UserImport.UserIDMatch.ContainsKey(cb))
                            { ct = UserImport.UserIDMatch[cb]; }
                            else { ct = 1; }

                            ctime = Convert.ToDateTime(ti.DefaultView[0]["EntryDate"]);
                        }
                    }
                    hi.Add("CurrentUserID", ct);

                    int pi;
                    // A missing project throws rather than warning. pi is also the key into
                    // ProjectImport.ProjectMemberMatch further down.
                    if (!ProjectImport.ProjectIDMatch.TryGetValue(Convert.ToInt32(row["ProjectID"]), out pi))
                    {
                        throw new System.InvalidOperationException(
                            String.Format("There's no project ID={0} identified for '{1}' task; most probably this is because the project did not imported due to error",
                            row["ProjectID"], row["Title"]));
                    }
                    hi.Add("Task_ProjectID", pi);

                    hi.Add("Task_Progress", ServiceUtility.CorrectParameterValue(row["PercentCompleted"]));

                    // The actual completion date is always null, even for fully progressed tasks.
                    // The creation date is the workflow time found above.
                    hi.Add("Task_ActualCompletionDate", null);
                    hi.Add("Task_CreationDate", ctime);

                    DateTime stime = Convert.ToDateTime(row["StartDate"]);
                    hi.Add("Task_StartDate", stime);

                    // A null estimated completion date leaves the end date empty. An end before
                    // the start is clamped: for example, a start of 10 March with an end of 8
                    // March stores 10 March as the end.
                    if (Convert.IsDBNull(row["EstCompletionDate"]))
                    {
                        hi.Add("Task_EndDate", null);
                    }
                    else
                    {
                        DateTime etime = Convert.ToDateTime(row["EstCompletionDate"]);
                        if (etime < stime)
                        {
                            EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning, String.Format("The end date {0:d} of task '{1}' is less than its start date {2:d}; setting end date equal to start", etime, row["Title"], stime));
                            etime = stime;
                        }
                        hi.Add("Task_EndDate", etime);
                    }
                    
                    hi.Add("Task_Duration", null);
                    hi.Add("EndDateSelected", true);
                    hi.Add("Task_EstimatedHours", ServiceUtility.CorrectParameterValue(row["EstDuration"]));
                    hi.Add("Task_FixedDate", null);
                    hi.Add("Task_IsMilestone", false);
                    
                    // Parents were queued ahead of their children, so a miss here means the
                    // parent's row never reached taskIDMatch.Add. The task is then imported
                    // without a parent.
                    int pt = Convert.ToInt32(row["ParentID"]);
                    int pti;
                    if (pt != 0)
                    {
                        if (TaskIDMatch.TryGetValue(pt, out pti))
                        {
                            hi.Add("Task_ParentID", pti);
                        }
                        else
                        {
                            EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning, String.Format("The parent ID={0} for task '{1}' is not identified, assuming no parent", pt, row["Title"]));
                            hi.Add("Task_ParentID", null);
                        }
                    }
                    else
                    {
                        hi.Add("Task_ParentID", null);
                    }

                    
                    // Any type value other than Task, Issue or Request becomes Task, so the switch
                    // below always picks one of the three custom field maps.
                    int tt = Convert.ToInt32(row["TaskType"]);
                    if (tt != (int)TaskTypeID.Task && tt != (int)TaskTypeID.Issue && tt != (int)TaskTypeID.Request)
                    {
                        EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning, String.Format("The type {0} for task '{1}' is not identified, assuming 'task' type", tt, row["Title"]));
                        tt = (int)TaskTypeID.Task;
                    }
                    hi.Add("Task_TaskTypeID", tt);
                    Dictionary<string, string> fields = new Dictionary<string, string>();
                    switch ((TaskTypeID)tt)
                    {
                        case TaskTypeID.Task:
                            fields = CustomFieldsImport.TaskCustomFields;
                            break;
                        case TaskTypeID.Issue:
                            fields = CustomFieldsImport.IssueCustomFields;
                            break;
                        case TaskTypeID.Request:
                            fields = CustomFieldsImport.RequestCustomFields;
                            break;
                    }
                    // Each map entry pairs a new field name with an EP4 column. The value is read
                    // from that column of the task row and sent as 'Task_' plus the new name.
                    foreach (string cfn in fields.Keys)
                    {
                        hi.Add("Task_" + cfn, ServiceUtility.CorrectParameterValue(row[fields[cfn]]));
                    }

                    int status;
                    // Status lookups are keyed by the EP4 status plus 1000 times the type value,
                    // which keeps the same EP4 status separate per type; for example, status 2 on
                    // type t looks up 2 + 1000*t. StatusImport.TaskStatusIDMatch must use the same
                    // encoding.
                    if (StatusImport.TaskStatusIDMatch.TryGetValue(Convert.ToInt32(row["Status"]) + 1000 * tt, out status))
                    {
                        hi.Add("Task_TaskStatusID",
                            status);
                    }
                    else
                    {
                        EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning, 
                            String.Format("The status {0} for task '{1}' is not identified, assuming default open status", 
                            row["Status"], row["Title"]));
                        // The fallback status depends on the type: Issue and Request each have
                        // their own default, and every other type uses the task default.
                        hi.Add("Task_TaskStatusID",
                            (tt == (int)TaskTypeID.Issue) ? TaskServiceUtility.DefaultIssueStatusID :
                            ((tt == (int)TaskTypeID.Request) ? TaskServiceUtility.DefaultRequestStatusID : 
                            TaskServiceUtility.DefaultTaskStatusID));
                    }
                    hi.Add("TaskStatus_TreatAsCompleted", false);

                    int cati;
                    // Abbreviation comes from the joined TT_Categories row and is matched against
                    // the keys that CategoryImport built.
                    if (CategoryImport.CategoryIDMatch.TryGetValue(Convert.ToString(row["Abbreviation"]), out cati))
                    {
                        hi.Add("Task_CategoryID", cati);
                    }
                    else
                    {
                        EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning, 
                            String.Format("The category {0} for task '{1}' is not identified, assuming no category",
                            row["Abbreviation"], row["Title"]));
                        hi.Add("Task_CategoryID", null);
                    }

                    TaskBillingType bt;
                    // When Billable is false, the task is NonBillable regardless of BillType. A
                    // billable task with BillType 1 is hourly, 2 is fixed price, and anything else
                    // is treated as hourly with a warning.
                    if (Convert.ToBoolean(row["Billable"]))
                    {
                        switch (Convert.ToInt32(row["BillType"]))
                        {
                            case 1: // Hourly billing
                                bt = TaskBillingType.HourlyProjectBilling;
                                break;
                            case 2: // Manual
                                bt = TaskBillingType.FixedPrice;
                                break;
                            default:
                                EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning,
                                    String.Format("Billing type {0} for task '{1}' is not identified, assuming 'Project billing settings' billing",
                                    row["BillType"], row["Title"]));
                                bt = TaskBillingType.HourlyProjectBilling;
                                break;
                        }
                    }
                    else
                    {
                        bt = TaskBillingType.NonBillable;
                    }
                    hi.Add("Task_BillingType", (int)bt);
                    
                    hi.Add("Task_BillingAmount", ServiceUtility.CorrectParameterValue(row["Amount"]));

                    int pri;
                    if (PriorityImport.PriorityIDMatch.TryGetValue(Convert.ToInt32(row["Priority"]), out pri))
                    {
                        hi.Add("Task_PriorityID", pri);
                    }
                    else
                    {
                        EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning,
                            String.Format("The priority {0} for task '{1}' is not identified, assuming default priority",
                            row["Priority"], row["Title"]));
                        hi.Add("Task_PriorityID", ProjectServiceUtility.DefaultPriorityID);
                    }
                    int ito, iti;
                    // A null or non-positive BugType means no issue type, without a warning. Only
                    // positive codes are looked up, with a warning when no mapping exists.
                    if (!Convert.IsDBNull(row["BugType"]))
                    {
                        ito = Convert.ToInt32(row["BugType"]);
                        if (ito <= 0)
                        {
                            hi.Add("Task_IssueTypeID", null);
                        }
                        else
                        {
                            if (IssueTypeImport.IssueTypeIDMatch.TryGetValue(Convert.ToInt32(row["BugType"]), out iti))
                            {
                                hi.Add("Task_IssueTypeID", iti);
                            }
                            else
                            {
                                EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning,
                                    String.Format("The bug type {0} for task '{1}' is not identified, assuming no issue type",
                                    ito, row["Title"]));
                                hi.Add("Task_IssueTypeID", null);
                            }
                        }
                    }
                    else
                    {
                        hi.Add("Task_IssueTypeID", null);
                    }

                    DataTable aa = new DataTable();
                    List<int> ii = new List<int>();
                    // Joined with TT_Users so the warnings can name the assignee.
                    SqlDataAdapter assigneeAdapter = new SqlDataAdapter(@"SELECT * 
FROM TT_TaskAssignee, TT_Users WHERE TT_TaskAssignee.UserID = TT_Users.UserID AND TaskID=@TaskID", ep4DBConnection);
                    assigneeAdapter.SelectCommand.Parameters.AddWithValue("@TaskID", row["TaskID"]);
                    assigneeAdapter.Fill(aa);
                    int au, pmi;
                    foreach (DataRow aRow in aa.Rows)
                    {
                        // Assignees whose user was not imported, or who are outside the project's
                        // members, are skipped with a warning.
                        if (!UserImport.UserIDMatch.TryGetValue(Convert.ToInt32(aRow["UserID"]), out au))
                        {
                            EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning,
                                String.Format("The assignee '{0}' for task '{1}' was not imported as a user, skipping",
                            aRow["DisplayName"], row["Title"]));
                            continue;
                        }
                        // The ProjectMemberMatch indexer expects an entry for pi. ii collects
                        // project member IDs, not user IDs.
                        if (ProjectImport.ProjectMemberMatch[pi].TryGetValue(au, out pmi))
                        {
                            ii.Add(pmi);
                        }
                        else
                        {
                            EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning,
                                String.Format("The assignee '{0}' for task '{1}' does not seem to be one of the project member, skipping",
                            aRow["DisplayName"], row["Title"]));
                        }
                    }

                    // Add the assignees
                    hi.Add("DoNotAddProjectAutoAssignee", true);
                    // Skipped assignees are not in ii, so a task whose assignees were all skipped
                    // is passed an empty list.
                    hi.Add("i_assignees", ii);

                    DataTable at = new DataTable();
                    // Columns are aliased to TaskAttachment_* names, and the ID is the negated EP4
                    // AttachID, so AttachID 12 becomes -12. The upload date is cast to DATETIME so
                    // the filled column is typed and can take ctime in the loop below. Each
                    // attachment therefore gets the task's creation time.
                    SqlDataAdapter attachmentAdapter = new SqlDataAdapter(@"SELECT FileName as TaskAttachment_FileName, Type as TaskAttachment_FileType, Size as TaskAttachment_FileLength, FileContents as TaskAttachment_FileContents,
'' as TaskAttachment_Description, CAST(NULL AS DATETIME) as TaskAttachment_UploadDate, -AttachID as TaskAttachment_TaskAttachmentID
FROM TT_Attach WHERE ParentType=1 AND ParentID=@ParentID", ep4DBConnection);
                    attachmentAdapter.SelectCommand.Parameters.AddWithValue("@ParentID", row["TaskID"]);
                    attachmentAdapter.Fill(at);
                    foreach (DataRow atRow in at.Rows)
                    {
                        atRow["TaskAttachment_UploadDate"] = ctime;
                    } 
                    hi.Add("Attachments", at);
                    
                    // The EP4 TaskID is passed with IdentityInsert, but taskIDMatch records
                    // whatever ID Insert returns, and later lookups use that returned value.
                    hi.Add("Task_TaskID", row["TaskID"]);
                    hi.Add("IdentityInsert", true);
                    string taskName = row["Title"].ToString();
                    string taskDescription = row["Description"].ToString();
                    // Descriptions longer than 4000 characters are cut to their first 3999, so a
                    // 5000-character text keeps 3999.
                    if (taskDescription.Length > 4000) taskDescription = taskDescription.Substring(0, 3999);
                    int count = 0;
                    List<KeyValuePair<string, KeyValuePair<int, int>>> vi = new List<KeyValuePair<string, KeyValuePair<int,int>>>();
                    int insertedID;
                    // Retries the insert until it succeeds, then sets taskName to null to end the
                    // loop. A duplicate-name error renames the task: the first retry cuts a name
                    // over 245 characters to 244 and appends ' Copy 1', and later retries bump the
                    // number, so 'Design' becomes 'Design Copy 1', then 'Design Copy 2'. A
                    // row-size error drops the last 50 description characters per retry. Any other
                    // error, or a size error with 50 or fewer characters left, is rethrown.
                    while (taskName != null)
                    {
                        hi["Task_Name"] = taskName;
                        hi["Task_Description"] = taskDescription;
                        try
                        {
                            insertedID = CommonOperationsService.Insert(
                            EntityClassesConfiguration.Instance["Task"], hi);
                            taskIDMatch.Add(Convert.ToInt32(row["TaskID"]), insertedID);
                            // The warning is written only when the stored name differs from the
                            // EP4 title.
                            if (count != 0)
                            {
                                EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning, 
                                    String.Format("The name for task '{0}' (ID={2}) was changed to '{1}' to avoid task name duplicating",
                                    row["Title"], taskName, row["TaskID"]));
                            }
                            taskName = null;
                        }
                        catch (MessageRegistrationException ex)
                        {
                            if (ex.Message == "task_duplicate_name_error")
                            {
                                if (count == 0)
                                {
                                    count++;
                                    if (taskName.Length > 245) taskName = taskName.Substring(0, 244);
                                    taskName += " Copy " + count;
                                }
                                else
                                {
                                    // Arguments are evaluated left to right, so with count 1 this
                                    // replaces 'Copy 1' with 'Copy 2' and leaves count at 2.
                                    taskName = taskName.Replace("Copy " + count, "Copy " + ++count);
                                }
                            }
                            else if (ex.Message == "task_row_size_error")
                            {
                                if (taskDescription.Length > 50)
                                {
                                    taskDescription = taskDescription.Substring(0, taskDescription.Length - 50);
                                }
                                else
                                {
                                    throw;
                                }
                            }
                            else
                            {
                                throw;
                            }
                        }
                    }
                });
        }

        /// <summary>
        /// Maps each EP4 task ID to the ID that Insert returned. It is filled only by ImportTasks
        /// and never cleared, so importing the same task twice makes Add throw.
        /// </summary>
        private static Dictionary<int, int> taskIDMatch = new Dictionary<int,int>();
        public static Dictionary<int, int> TaskIDMatch
        {
            get
            {
                return TaskImport.taskIDMatch;
            }
        }

        /// <summary>
        /// New IDs of tasks that have already received a dependency in this process, which limits
        /// each dependent task to one dependency.
        /// </summary>
        private static List<int> dependentTaskIDs = new List<int>();

        public static void ImportTaskDepencencies(SqlConnection ep4DBConnection)
        {
            // Ordered by MasterTask then DependentTask, so when one task depends on several
            // masters, the dependency on the lowest EP4 master ID is kept. For example, rows 3
            // then 8 and 5 then 8 keep the first and skip the second with a warning.
            UpgraderHelper.RunEntityImport(
                ep4DBConnection,
                @"SELECT DISTINCT MasterTask, DependentTask, Type, Delay, TT_Tasks.Title FROM TT_TaskDependencies, TT_Tasks
WHERE TT_TaskDependencies.MasterTask=TT_Tasks.TaskID ORDER BY MasterTask, DependentTask",
                "Task dependency for task", "Title", null,
                delegate(DataRow row)
                {
                    // Every known code overwrites this value, and unknown codes leave it unused
                    // because knownType becomes false.
                    TaskDependencyType tdt = TaskDependencyType.FinishToStart;
                    bool knownType = true;
                    switch (Convert.ToInt32(row["Type"]))
                    {
                        case 0:
                            tdt = TaskDependencyType.FinishToStart;
                            break;
                        case 1:
                            tdt = TaskDependencyType.StartToStart;
                            break;
                        case 2:
                            tdt = TaskDependencyType.FinishToFinish;
                            break;
                        default:
                            EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning,
                                String.Format("Dependency type '{0}' for task '{1}' is not identified, assuming no dependency",
                                row["Type"], row["Title"])); 
                            knownType = false;
                            break;

                    }
                    // Code 0 maps to FinishToStart. Rows with unknown codes are reported above and
                    // skipped here.
                    if (knownType)
                    {
                        Dictionary<string, object> hi = new Dictionary<string, object>();
                        hi.Add("CurrentUserID", 1);
                        hi.Add("TaskDependency_Type", (int)tdt);
                        hi.Add("TaskDependency_Delay", ServiceUtility.CorrectParameterValue(row["Delay"]));
                        int mt;
                        // Both ends must already be in taskIDMatch. An unmapped master or
                        // dependent throws rather than warning, so ImportTasks must run first.
                        if (!taskIDMatch.TryGetValue(Convert.ToInt32(row["MasterTask"]), out mt))
                        {
                            throw new System.InvalidOperationException(
                                String.Format("There's no master task ID={0} identified for '{1}' task's dependency; most probably this is because the task did not imported due to error",
                                row["MasterTask"], row["Title"]));
                        }
                        hi.Add("TaskDependency_MasterTaskID", mt);
                        int dt;
                        if (!taskIDMatch.TryGetValue(Convert.ToInt32(row["DependentTask"]), out dt))
                        {
                            throw new System.InvalidOperationException(
                                String.Format("There's no dependent task ID={0} identified for '{1}' task's dependency; most probably this is because the task did not imported due to error",
                                row["DependentTask"], row["Title"]));
                        }
                        
                        // The check uses the new dependent ID, so it applies across different
                        // masters, not only to repeated identical rows.
                        if (dependentTaskIDs.Contains(dt))
                        {
                            EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning,
                                String.Format("Duplicate dependency record for task '{0}', skipping", row["Title"]));
                        }
                        else
                        {
                            hi.Add("TaskDependency_DependentTaskID", dt);
                            CommonOperationsService.Insert(
                                EntityClassesConfiguration.Instance["TaskDependency"], hi);
                            dependentTaskIDs.Add(dt);
                        }
                    }
                });
        }
    }
}

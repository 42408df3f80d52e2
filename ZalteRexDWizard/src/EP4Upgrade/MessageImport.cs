/*
 * Copies message board posts and projects from an older SQL Server database into the new system.
 * Each import passes a SELECT query and a per-row delegate to UpgraderHelper.RunEntityImport; the
 * delegate turns one source row into a parameter dictionary and calls
 * CommonOperationsService.Insert. Old IDs are translated through static maps filled by other
 * imports (UserImport, TaskImport, StatusImport, PriorityImport, CustomerImport, RoleImport,
 * CustomFieldsImport), so those must be filled before these delegates run. ProjectImport also
 * records its own old-to-new project ID map and saved member sets for later use. Values that
 * cannot be mapped are either replaced by a default with a warning on EP4UpgradeForm, or cause an
 * exception for that row.
 */
using System;
using System.Data;
using System.Collections.Generic;
using System.Data.SqlClient;

using LogicSoftware.Framework.Service;
using LogicSoftware.ZalteRex.Service;
using LogicSoftware.Framework.Common.Configuration;
using LogicSoftware.Framework.Common;
using System.Xml;

using LogicSoftware.ZalteRex.Service.Project;
using LogicSoftware.ZalteRex.Service.Role;
using Microsoft.Practices.EnterpriseLibrary.Logging;
namespace ZalteRex.DWizard.EP4Upgrade
{
    /// <summary>
    /// Imports TT_MessageBoard rows as Message entities attached to already imported tasks.
    /// </summary>
    static class MessageImport
    {
        static UpgraderHelper.RunEntityImportDelegate p;

        /// <summary>
        /// Each source row becomes one Message insert. The poster and the parent task must both be
        /// found in the ID maps, or the delegate throws before anything is inserted for that row.
        /// </summary>
        public static void ImportMessages(SqlConnection ep4DBConnection)
        {
            UpgraderHelper.RunEntityImport(ep4DBConnection, "SELECT ParentID, ParentType, PostedBy, MessageText, PostDate FROM TT_MessageBoard",
                "Message", "MessageText", null,
                delegate(DataRow row)
                {
                    int currentUserID;
                    // The poster must have been imported by UserImport first. A missing mapping
                    // throws here, so no parameters are built and no insert happens for this row.
                    if (!UserImport.UserIDMatch.TryGetValue(Convert.ToInt32(row["PostedBy"]), out currentUserID))
                        throw new InvalidOperationException(String.Format("There's no user ID={0} found, the message will not be imported", row["PostedBy"]));
                
                    Dictionary<string, object> parameters = new Dictionary<string, object>();
                    parameters.Add("CurrentUserID", currentUserID);
                    string   messageText = Convert.ToString(row["MessageText"]);
                    // The text is capped only when it exceeds 2000 characters, and then it is cut
                    // to its first 1999. For example, 2500 characters become 1999, while exactly
                    // 2000 are kept whole.
                    if (messageText.Length > 2000) messageText = messageText.Substring(0, 1999);
                    parameters.Add("Message_MessageText", messageText);
                    parameters.Add("Message_PostDate", ServiceUtility.CorrectParameterValue(row["PostDate"]));
                    // The mapped poster is used both as the acting user (CurrentUserID) and as the
                    // stored author of the message.
                    parameters.Add("Message_UserID", currentUserID);

                    int taskID;
                    // ParentID is looked up only in the task map, so task import must already have
                    // run. An unmapped parent throws, and the message is not inserted.
                    if (!TaskImport.TaskIDMatch.TryGetValue(Convert.ToInt32(row["ParentID"]), out taskID))
                        throw new InvalidOperationException(String.Format("There's no task ID={0} found, probably it have not been imported due to errors.", row["ParentID"]));
                    parameters.Add("Message_TaskID", taskID);

                    CommonOperationsService.Insert(EntityClassesConfiguration.Instance["Message"], parameters);
                }
            );
        }
    }

    /// <summary>
    /// Imports TT_Projects rows, together with their members, permissions, auto-assign settings,
    /// attachments, payments, expenses and notification rules. It keeps static maps that later
    /// imports can read.
    /// </summary>
    public static class ProjectImport
    {
        /// <summary>
        /// Maps each old ProjectID to the new project ID returned by Insert. Entries are added only
        /// after a successful insert. Because the map is static and filled with Add, a second run
        /// in the same process throws on the first repeated ProjectID.
        /// </summary>
        static Dictionary<int, int> projectIDMatch = new Dictionary<int, int>();
        public static Dictionary<int, int> ProjectIDMatch
        {
            get
            {
                return projectIDMatch;
            }
        }

        /// <summary>
        /// Maps a new project ID to the member dictionary that Insert leaves in the parameters
        /// under "SavedProjectMembers". One entry is added per imported project.
        /// </summary>
        static Dictionary<int, Dictionary<int, int>> projectMemberMatch = new Dictionary<int, Dictionary<int, int>>();
        public static Dictionary<int, Dictionary<int, int>> ProjectMemberMatch
        {
            get
            {
                return projectMemberMatch;
            }
        }

        /// <summary>
        /// Runs a query with exactly one parameter and appends its rows to the given table.
        /// SqlDataAdapter.Fill opens the connection itself if it is closed, and closes it again
        /// afterwards.
        /// </summary>
        static void FillTable(DataTable table, string query, string parameterName, object parameterValue, SqlConnection connection)
        {
            SqlDataAdapter adapter = new SqlDataAdapter(query, connection);
            adapter.SelectCommand.Parameters.AddWithValue(parameterName, parameterValue);
            adapter.Fill(table);
        }

        /// <summary>
        /// The delegate builds one large parameter set per project and inserts it, retrying with a
        /// shorter description when the row is too large. After that it records the ID mappings and
        /// inserts payments, expenses and notification rules against the new project ID.
        /// </summary>
        public static void ImportProjects(SqlConnection ep4DBConnection)
        {
            UpgraderHelper.RunEntityImport(ep4DBConnection, "SELECT * FROM TT_Projects", "Project", "Name", null,
                delegate (DataRow row)
                {
                    Dictionary<string, object> parameters = new Dictionary<string, object>();

                    DataTable dtworkflow = new DataTable();
                    // Gets the project's workflow rows of object type 1, ordered by WflID. Further
                    // down, the first row with Action 1 gives the project creator.
                    FillTable(dtworkflow, "SELECT * FROM TT_Workflow WHERE ObjectType = 1 AND ObjectID=@ProjectID ORDER BY WflID", "@ProjectID", row["ProjectID"], ep4DBConnection);
                    int currentUserID;
                    // With no workflow rows at all, user 1 becomes the creator and acting user for
                    // every insert of this project, and a warning is shown.
                    if (dtworkflow.Rows.Count < 1)
                    {
                        EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning, String.Format("Project '{0}' does not have workflow records; assuming that project creator is administrator", row["Name"]));
                        currentUserID = 1;
                    }
                    else 
                    {
                        dtworkflow.DefaultView.RowFilter = "Action = 1";
                        // The view has a filter but no Sort, so it keeps the WflID order of the
                        // query and [0] is the earliest matching record. Its UserID is read with
                        // the map indexer, which throws KeyNotFoundException if that user was not
                        // imported.
                        if (dtworkflow.DefaultView.Count < 1)
                        {
                            EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning, String.Format("Project '{0}' does not have 'creation' workflow record; assuming that project creator is administrator", row["Name"]));
                            currentUserID = 1;
                        }
                        else
                            currentUserID = UserImport.UserIDMatch[Convert.ToInt32(dtworkflow.DefaultView[0]["UserID"])];
                    }
                    //Common information
                    parameters.Add("CurrentUserID", currentUserID);
                    // Start date and creation date both come from CreationDate. EndDateSelected is
                    // true with EstCompletionDate as the end, and the actual completion date and
                    // duration are passed as null.
                    parameters.Add("Project_Name", ServiceUtility.CorrectParameterValue(row["Name"]));
                    parameters.Add("Project_EndDate", ServiceUtility.CorrectParameterValue(row["EstCompletionDate"]));
                    parameters.Add("Project_ActCompletionDate", null);
                    parameters.Add("Project_Duration", null);
                    parameters.Add("EndDateSelected", true);
                    parameters.Add("Project_StartSate", ServiceUtility.CorrectParameterValue(row["CreationDate"]));
                    parameters.Add("Project_Progress", ServiceUtility.CorrectParameterValue(row["PercentCompleted"]));
                    parameters.Add("Project_CreationDate", ServiceUtility.CorrectParameterValue(row["CreationDate"]));
                    parameters.Add("Project_CreatorID", currentUserID);
                    parameters.Add("Project_EstimatedHours", ServiceUtility.CorrectParameterValue(row["EstDuration"]));

                    // Project status
                    int projectStatusID;
                    // An unmapped status does not stop the import: a warning is shown and
                    // ProjectServiceUtility.DefaultProjectStatusID is used instead.
                    if (StatusImport.ProjectStatusIDMatch.TryGetValue(Convert.ToInt32(row["Status"]), out projectStatusID))
                        parameters.Add("Project_ProjectStatusID", projectStatusID);
                    else
                    {
                        EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning, String.Format("The status {0} for project '{1}' is not identified, assuming default open status", row["Status"], row["Name"]));
                        parameters.Add("Project_ProjectStatusID", ProjectServiceUtility.DefaultProjectStatusID);
                    }
                    // Billing information
                    ProjectBillingType billingType = ProjectBillingType.ResourseHourlyRate;
                    // Source billing codes 1 to 5 map to fixed enum values. For example, 3 becomes
                    // Notbillable, while an unknown code such as 7 shows a warning and falls back
                    // to ResourseHourlyRate.
                    switch (Convert.ToInt32(row["BillingType"]))
                    {
                        case 1:
                            billingType = ProjectBillingType.ResourseHourlyRate;
                            break;
                        case 2:
                            billingType = ProjectBillingType.TotalBudget;
                            break;
                        case 3:
                            billingType = ProjectBillingType.Notbillable;
                            break;
                        case 4:
                            billingType = ProjectBillingType.FixedMonthlyRate;
                            break;
                        case 5:
                            billingType = ProjectBillingType.ResourceDailyRate;
                            break;
                        default:
                            EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning, String.Format("Billing type {0} for project '{1}' is not identified, assuming 'Resource hourly rate' billing", row["BillingType"], row["Name"]));
                            billingType = ProjectBillingType.ResourseHourlyRate;
                            break;
                    }
                    parameters.Add("Project_BillingType", (int)billingType);
                    parameters.Add("Project_BillingAmount", ServiceUtility.CorrectParameterValue(row["Amount"]));

                    //Priority
                    int priority;
                    // An unmapped priority shows a warning and falls back to
                    // ProjectServiceUtility.DefaultPriorityID.
                    if (PriorityImport.PriorityIDMatch.TryGetValue(Convert.ToInt32(row["Priority"]), out priority))
                        parameters.Add("Project_PriorityID", priority);
                    else
                    {
                        EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning, String.Format("The priority {0} for project '{1}' is not identified, assuming default priority", row["Priority"], row["Name"]));
                        parameters.Add("Project_PriorityID", ProjectServiceUtility.DefaultPriorityID);
                    }

                    // Check if project is associated with customer
                    int customerID;
                    // Project_CustomerID is added on every path. A DBNull customer gives null with
                    // no warning, and a customer ID missing from the map gives null with a
                    // warning.
                    if (!Convert.IsDBNull(row["CustomerID"]))
                    {
                        if (CustomerImport.CustomerIDMatch.TryGetValue(Convert.ToInt32(row["CustomerID"]), out customerID))
                            parameters.Add("Project_CustomerID", customerID);
                        else
                        {
                            EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning, String.Format("The customer ID={0} for project '{1}' is not identified, assuming no customer", row["CustomerID"], row["Name"]));
                            parameters.Add("Project_CustomerID", null);
                        }
                    }
                    else
                    {
                        parameters.Add("Project_CustomerID", null);
                    }

                    // Custom fields
                    foreach (String field in CustomFieldsImport.ProjectCustomFields.Keys)
                    {
                        // ProjectCustomFields maps a target field suffix to a source column name.
                        // Each entry adds "Project_" plus the key, taking its value from the named
                        // column of the project row.
                        parameters.Add("Project_" + field, ServiceUtility.CorrectParameterValue(row[CustomFieldsImport.ProjectCustomFields[field]]));
                    }
                    // Project members

                    #region Project member section
                    DataTable projectMembers = new DataTable();
                    // The join with TT_Users supplies DisplayName, which is used only in the
                    // context text for permission lookups.
                    FillTable(projectMembers, "SELECT TT_ProjectMembers.*, TT_Users.DisplayName FROM TT_ProjectMembers, TT_Users WHERE TT_ProjectMembers.UserID=TT_Users.UserID AND ProjectID=@ProjectID", "@ProjectID", row["ProjectID"], ep4DBConnection);

                    // Both dictionaries are keyed by the new user ID: the first holds the new role
                    // ID and the second the permission set. Add throws if the same user appears
                    // twice in one project.
                    Dictionary<int, int> newProjectMembers = new Dictionary<int, int>();
                    Dictionary<int, Dictionary<String, object>> newProjectMemberPermissions = new Dictionary<int, Dictionary<string, object>>();

                    // Set when any member has source role 2. If it stays false, user 1 is made
                    // project manager after the loop.
                    bool adminFound = false;
                    foreach (DataRow projectMember in projectMembers.Rows)
                    {
                        // evaluate new project member permission set
                        Dictionary<String, object> permissionSet = new Dictionary<string, object>();

                        XmlDocument ep4Security = new XmlDocument();
                        // The member's Security column must hold well-formed XML. Unlike the
                        // auto-assign XML further down, a parse error is not caught here.
                        ep4Security.LoadXml(projectMember["Security"].ToString());

                        int ep4RoleID = Convert.ToInt32(projectMember["RoleID"]);
                        if (ep4RoleID == 2)
                            adminFound = true;
                        // This static context on UpgraderHelper is reassigned for each member
                        // before that member's GetPermission calls, so the order of these two
                        // steps matters.
                        UpgraderHelper.PermissionGetContext = String.Format("Project member '{0}' of project '{1}'", projectMember["DisplayName"], row["Name"]);

                        // Role 2 forces the view-all and edit permissions for tasks, issues and
                        // requests on. Time-entry, create, delete and manage permissions come only
                        // from the XML.
                        permissionSet.Add("CanAccessAllTasks", UpgraderHelper.GetPermission(ep4Security, "ViewAllTasks") || ep4RoleID == 2);
                        permissionSet.Add("CanAccessAllIssues", UpgraderHelper.GetPermission(ep4Security, "ViewAllBugs") || ep4RoleID == 2);
                        permissionSet.Add("CanAccessAllRequests", UpgraderHelper.GetPermission(ep4Security, "ViewAllRequests") || ep4RoleID == 2);
                        permissionSet.Add("CanAccessAllTimeEntries", UpgraderHelper.GetPermission(ep4Security, "ViewAllTimeEntries"));

                        permissionSet.Add("CanEditProject", UpgraderHelper.GetPermission(ep4Security, "EditOwnProjects"));
                        permissionSet.Add("CanEditAllTasks", UpgraderHelper.GetPermission(ep4Security, "EditAllTasks") || ep4RoleID == 2);
                        permissionSet.Add("CanEditAllIssues", UpgraderHelper.GetPermission(ep4Security, "EditAllBugs") || ep4RoleID == 2);
                        permissionSet.Add("CanEditAllRequests", UpgraderHelper.GetPermission(ep4Security, "EditAllRequests") || ep4RoleID == 2);
                        permissionSet.Add("CanEditAssignedTasks", UpgraderHelper.GetPermission(ep4Security, "EditOwnTasks") || ep4RoleID == 2);
                        permissionSet.Add("CanEditAssignedIssues", UpgraderHelper.GetPermission(ep4Security, "EditOwnBugs") || ep4RoleID == 2);
                        permissionSet.Add("CanEditAssignedRequests", UpgraderHelper.GetPermission(ep4Security, "EditOwnRequests") || ep4RoleID == 2);
                        // Edit rights on all time entries are derived from the same
                        // ViewAllTimeEntries flag as the view right above.
                        permissionSet.Add("CanEditAllTimeEntries", UpgraderHelper.GetPermission(ep4Security, "ViewAllTimeEntries"));

                        permissionSet.Add("CanCreateTasks", UpgraderHelper.GetPermission(ep4Security, "AddTasks"));
                        permissionSet.Add("CanCreateIssues", UpgraderHelper.GetPermission(ep4Security, "AddBugs"));
                        permissionSet.Add("CanCreateRequests", UpgraderHelper.GetPermission(ep4Security, "AddRequests"));
                        permissionSet.Add("CanCreateTimeEntries", UpgraderHelper.GetPermission(ep4Security, "AddTimeEntries"));
                        // Both Assign and AddTimeEntries must be granted. For example,
                        // AddTimeEntries without Assign gives false here.
                        permissionSet.Add("CanCreateTimeEntriesForOther", UpgraderHelper.GetPermission(ep4Security, "Assign") && UpgraderHelper.GetPermission(ep4Security, "AddTimeEntries"));

                        permissionSet.Add("CanDeleteProject", UpgraderHelper.GetPermission(ep4Security, "DeleteOwnProjects"));
                        permissionSet.Add("CanDeleteAllTasks", UpgraderHelper.GetPermission(ep4Security, "DeleteAllTasks"));
                        permissionSet.Add("CanDeleteAllIssues", UpgraderHelper.GetPermission(ep4Security, "DeleteAllBugs"));
                        permissionSet.Add("CanDeleteAllRequests", UpgraderHelper.GetPermission(ep4Security, "DeleteAllRequests"));
                        permissionSet.Add("CanDeleteAssignedTasks", UpgraderHelper.GetPermission(ep4Security, "DeleteOwnTasks"));
                        permissionSet.Add("CanDeleteAssignedIssues", UpgraderHelper.GetPermission(ep4Security, "DeleteOwnBugs"));
                        permissionSet.Add("CanDeleteAssignedRequests", UpgraderHelper.GetPermission(ep4Security, "DeleteOwnRequests"));
                        // Deleting all time entries needs both ViewAllTimeEntries and Assign.
                        permissionSet.Add("CanDeleteAllTimeEntries", UpgraderHelper.GetPermission(ep4Security, "ViewAllTimeEntries") && UpgraderHelper.GetPermission(ep4Security, "Assign"));

                        permissionSet.Add("CanManage", UpgraderHelper.GetPermission(ep4Security, "Assign"));

                        // The indexer throws KeyNotFoundException for a member whose user was not
                        // imported. That aborts the whole project row, not just this member.
                        int newUserID = UserImport.UserIDMatch[Convert.ToInt32(projectMember["UserID"])];

                        // The source role must have been imported by RoleImport, or the indexer
                        // throws.
                        newProjectMembers.Add(newUserID, RoleImport.RoleIDMatch[ep4RoleID]);
                        newProjectMemberPermissions.Add(newUserID, permissionSet);
                    }

                    // Without a role-2 member, user 1 gets the default project manager role and
                    // its default permission set. An existing membership of user 1 is overwritten;
                    // otherwise user 1 is added as a new member. Either way a warning is shown.
                    if (!adminFound)
                    {
                        if (newProjectMembers.ContainsKey(1))
                        {
                            newProjectMembers[1] = RoleServiceUtility.DefaultProjectManagerRoleId;
                            newProjectMemberPermissions[1] = ProjectServiceUtility.GetDefaultPermissionsSet(RoleServiceUtility.DefaultProjectManagerRoleId);
                            EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning, String.Format("The '{0}' project doesn't have any project manager, an Administrator's role and permission set was changed to Project Manager for this project", row["Name"]));
                        }
                        else
                        {
                            newProjectMembers.Add(1, RoleServiceUtility.DefaultProjectManagerRoleId);
                            newProjectMemberPermissions.Add(1, ProjectServiceUtility.GetDefaultPermissionsSet(RoleServiceUtility.DefaultProjectManagerRoleId));
                            EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning, String.Format("The '{0}' project doesn't have any project manager, an Administrator has been added to this project with Project Manager role", row["Name"]));
                        }
                    }
                    // The member and permission dictionaries go to Insert through the same
                    // parameter set as the project fields.
                    parameters.Add("ProjectMembers", newProjectMembers);
                    parameters.Add("ProjectMemberPermissions", newProjectMemberPermissions);
                    #endregion

                    // Project auto-assignment

                    #region Project Autoassign section
                    // Extracting autoassign info from XML
                    XmlDocument autoassignConfig = new XmlDocument();
                    XmlNode bugsNode = null;
                    XmlNode requestsNode = null;
                    // A DBNull column gives an empty string, and LoadXml throws XmlException on it
                    // and on malformed XML. The catch leaves both nodes null, so each case only
                    // produces the "no autoassign" warnings below.
                    try
                    {
                        autoassignConfig.LoadXml(row["AutoAssignConfig"].ToString());
                        bugsNode = autoassignConfig.SelectSingleNode("autoassign/bugs");
                        requestsNode = autoassignConfig.SelectSingleNode("autoassign/requests");
                    }
                    catch (XmlException)
                    {
                    }

                    int? bugsUserID = null;
                    int? requestsUserID = null;
                    if (bugsNode == null)
                        EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning, String.Format("There's no autoassign detected for issues for '{0}' project, assuming no autoassign", row["Name"]));
                    else
                    {
                        // A missing userID attribute gives a warning. A non-numeric value is not
                        // caught, and Convert.ToInt32 throws FormatException.
                        XmlAttribute userIDAttr = bugsNode.Attributes["userID"];
                        if (userIDAttr == null)
                            EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning, String.Format("There's no value detected in issues autoassign config for '{0}' project, assuming no autoassign", row["Name"]));
                        else
                            bugsUserID = Convert.ToInt32(userIDAttr.Value);
                    }
                    if (requestsNode == null)
                        EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning, String.Format("There's no autoassign detected for requests for '{0}' project, assuming no autoassign", row["Name"]));
                    else
                    {
                        XmlAttribute userIDAttr = requestsNode.Attributes["userID"];
                        if (userIDAttr == null)
                            EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning, String.Format("There's no value detected in requests autoassign config for '{0}' project, assuming no autoassign", row["Name"]));
                        else
                            requestsUserID = Convert.ToInt32(userIDAttr.Value);
                    }

                    // Task auto-assign is never imported and is always passed as null.
                    parameters.Add("TaskAutoAssignUserID", null);

                    int autoAssignUserID;
                    // A stored 0 means no autoassign. An ID that cannot be matched is reported
                    // with a warning and passed on as null.
                    if (bugsUserID == 0) bugsUserID = null;
                    if (bugsUserID != null)
                    {
                        // autoAssignUserID is reused for the request lookup below. Each successful
                        // TryGetValue overwrites it before use, so no value carries over.
                        if (UserImport.UserIDMatch.TryGetValue(bugsUserID.Value, out autoAssignUserID))
                            bugsUserID = autoAssignUserID;
                        else
                        {
                            EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning, String.Format("There's no user corresponding to ID={0} in issue autoassign config for '{1}' project, assuming no autoassign", bugsUserID.Value, row["Name"]));
                            bugsUserID = null;
                        }
                    }
                    // The key is always added, holding either a mapped new user ID or null.
                    parameters.Add("IssueAutoAssignUserID", bugsUserID);

                    if (requestsUserID == 0) requestsUserID = null;
                    if (requestsUserID != null)
                    {
                        if (UserImport.UserIDMatch.TryGetValue(requestsUserID.Value, out autoAssignUserID))
                            requestsUserID = autoAssignUserID;
                        else
                        {
                            EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning, String.Format("There's no user corresponding to ID={0} in request autoassign config for '{1}' project, assuming no autoassign", requestsUserID.Value, row["Name"]));
                            requestsUserID = null;
                        }
                    }
                    parameters.Add("RequestAutoAssignUserID", requestsUserID);
                    #endregion
                    // The auto-assign record ID is passed as null, while the three user IDs above
                    // are passed separately.
                    parameters.Add("ProjectAutoAssign_ProjectAutoAssignID", null);

                    // Attachments
                    DataTable attachments = new DataTable();
                    // The query renames the columns to the ProjectAttachment_* names, sets an
                    // empty description and negates AttachID (12 becomes -12). CAST(NULL AS
                    // DATETIME) gives the upload date column a DateTime type, so the loop below
                    // can store dates in it.
                    FillTable(attachments,
@"SELECT FileName as ProjectAttachment_FileName, Type as ProjectAttachment_FileType, Size as ProjectAttachment_FileLength, FileContents as ProjectAttachment_FileContents,
'' as ProjectAttachment_Description, CAST(NULL AS DATETIME) as ProjectAttachment_UploadDate, -AttachID as ProjectAttachment_ProjectAttachmentID
FROM TT_Attach WHERE ParentType=4 AND ParentID=@ProjectID", "@ProjectID", row["ProjectID"], ep4DBConnection);
                    // Every attachment gets the project's CreationDate as its upload date.
                    foreach (DataRow attach in attachments.Rows) attach["ProjectAttachment_UploadDate"] = row["CreationDate"];
                    parameters.Add("Attachments", attachments);

                    // The old ProjectID is passed along with IdentityInsert set to true, and
                    // creation of the default notification is switched off for this project.
                    parameters.Add("DoNotCreateDefaultNotification", true);
                    parameters.Add("Project_ProjectID", row["ProjectID"]);
                    parameters.Add("IdentityInsert", true);
                    string proj_desc = row["Description"].ToString();
                    // Descriptions longer than 3840 characters are cut to 3839 before the first
                    // attempt. For example, 4000 characters become 3839.
                    if (proj_desc.Length > 3840)
                    {
                        proj_desc = proj_desc.Substring(0, 3839);
                    }
                    int projectID = 0;
                    // The loop ends only when Insert succeeds, which sets proj_desc to null, or
                    // when an exception escapes. Each "project_row_size_error" removes 50
                    // characters and retries, for example 3839, then 3789, then 3739. At 50
                    // characters or fewer the error is rethrown, and any other error is rethrown
                    // at once. Assigning with the indexer lets each retry overwrite the same key.
                    while (proj_desc != null)
                    {
                        try
                        {
                            parameters["Project_Description"] = proj_desc;
                            projectID = CommonOperationsService.Insert(EntityClassesConfiguration.Instance["Project"], parameters);
                            proj_desc = null;
                        }
                        catch (MessageRegistrationException ex)
                        {
                            if (ex.Message == "project_row_size_error")
                            {
                                if (proj_desc.Length > 50)
                                {
                                    proj_desc = proj_desc.Substring(0, proj_desc.Length - 50);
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

                    // The maps are filled only after a successful insert. SavedProjectMembers is
                    // read from the same parameters dictionary, so it must be present once Insert
                    // returns, or the indexer throws KeyNotFoundException.
                    projectIDMatch.Add(Convert.ToInt32(row["ProjectID"]), projectID);
                    projectMemberMatch.Add(projectID, (Dictionary<int, int>)parameters["SavedProjectMembers"]);

                    // Add project registers
                    DataTable projectBudget = new DataTable();
                    // Payments and expenses are merged into one list, with expense amounts
                    // negated. For example, an expense of 200 is inserted as a Payment of -200.
                    FillTable(projectBudget,
@"SELECT PayID as ItemID, PayDate as ItemDate, Amount, Description FROM TT_Payments WHERE ProjectID=@ProjectID 
UNION ALL SELECT ExpID as ItemID, ExpDate as ItemDate, -Amount as Amount, Description FROM TT_Expenses WHERE ProjectID=@ProjectID", "@ProjectID", row["ProjectID"], ep4DBConnection);

                    // Each budget item becomes a Payment on the new project ID, with the project
                    // creator as acting user.
                    foreach (DataRow row2 in projectBudget.Rows)
                    {
                        Dictionary<string, object> budgetParameters = new Dictionary<string, object>();
                        budgetParameters.Add("CurrentUserID", currentUserID);
                        budgetParameters.Add("Payment_ProjectID", projectID);
                        budgetParameters.Add("Payment_PaymentDate", row2["ItemDate"]);
                        budgetParameters.Add("Payment_Amount", row2["Amount"]);
                        budgetParameters.Add("Payment_Description", row2["Description"]);
                        CommonOperationsService.Insert(EntityClassesConfiguration.Instance["Payment"], budgetParameters);
                    }

                    // Add project notifications
                    DataTable projectNotifications = new DataTable();
                    FillTable(projectNotifications,
@"SELECT * FROM NF_Notifications WHERE ProjectID=@ProjectID", "@ProjectID", row["ProjectID"], ep4DBConnection);

                    foreach (DataRow row2 in projectNotifications.Rows)
                    {
                        Dictionary<string, object> budgetParameters = new Dictionary<string, object>();
                        budgetParameters.Add("CurrentUserID", currentUserID);
                        budgetParameters.Add("Notification_ProjectID", projectID);
                        budgetParameters.Add("Notification_Name", ServiceUtility.CorrectParameterValue(row2["Title"]));
                        budgetParameters.Add("Notification_Enabled", ServiceUtility.CorrectParameterValue(row2["Enabled"]));
                        // PM wins over AU. For example, PM false and AU true gives AssignedUser,
                        // and both false gives Other.
                        budgetParameters.Add("Notification_Recipients",
                            Convert.ToBoolean(row2["PM"]) ? RecipientType.OnlyToManager : Convert.ToBoolean(row2["AU"]) ? RecipientType.AssignedUser : RecipientType.Other);
                        budgetParameters.Add("Notification_NotifyCreator", ServiceUtility.CorrectParameterValue(row2["Creator"]));
                        budgetParameters.Add("Notification_NotifyWhoMadeChange", false);
                        // Every known event key is preset to Unspecified. This keeps the full set
                        // present in the insert, and the ContainsKey test below accepts only these
                        // keys.
                        budgetParameters.Add("Notification_EventTaskAdd", (int)NotificationEvent.Unspecified);
                        budgetParameters.Add("Notification_EventTaskEdit", (int)NotificationEvent.Unspecified);
                        budgetParameters.Add("Notification_EventTaskAssign", (int)NotificationEvent.Unspecified);
                        budgetParameters.Add("Notification_EventTaskComplete", (int)NotificationEvent.Unspecified);
                        budgetParameters.Add("Notification_EventTaskDelete", (int)NotificationEvent.Unspecified);

                        budgetParameters.Add("Notification_EventIssueAdd", (int)NotificationEvent.Unspecified);
                        budgetParameters.Add("Notification_EventIssueEdit", (int)NotificationEvent.Unspecified);
                        budgetParameters.Add("Notification_EventIssueAssign", (int)NotificationEvent.Unspecified);
                        budgetParameters.Add("Notification_EventIssueComplete", (int)NotificationEvent.Unspecified);
                        budgetParameters.Add("Notification_EventIssueDelete", (int)NotificationEvent.Unspecified);

                        budgetParameters.Add("Notification_EventRequestAdd", (int)NotificationEvent.Unspecified);
                        budgetParameters.Add("Notification_EventRequestEdit", (int)NotificationEvent.Unspecified);
                        budgetParameters.Add("Notification_EventRequestAssign", (int)NotificationEvent.Unspecified);
                        budgetParameters.Add("Notification_EventRequestComplete", (int)NotificationEvent.Unspecified);
                        budgetParameters.Add("Notification_EventRequestDelete", (int)NotificationEvent.Unspecified);

                        budgetParameters.Add("Notification_EventEventAdd", (int)NotificationEvent.Unspecified);
                        budgetParameters.Add("Notification_EventEventEdit", (int)NotificationEvent.Unspecified);
                        budgetParameters.Add("Notification_EventEventAssign", (int)NotificationEvent.Unspecified);
                        budgetParameters.Add("Notification_EventEventDelete", (int)NotificationEvent.Unspecified);

                        budgetParameters.Add("Notification_EventMessageAdd", (int)NotificationEvent.Unspecified);
                        budgetParameters.Add("Notification_EventMessageEdit", (int)NotificationEvent.Unspecified);
                        budgetParameters.Add("Notification_EventMessageDelete", (int)NotificationEvent.Unspecified);

                        budgetParameters.Add("Notification_EventAttachmentAdd", (int)NotificationEvent.Unspecified);
                        budgetParameters.Add("Notification_EventAttachmentDelete", (int)NotificationEvent.Unspecified);


                        DataTable events = new DataTable();
                        FillTable(events,
@"SELECT * FROM NF_NotificationDetails, NF_Actions WHERE NF_NotificationDetails.ActionID=NF_Actions.ActionID AND NF_NotificationDetails.NotificationID=@NotificationID", "@NotificationID", row2["NotificationID"], ep4DBConnection);

                        foreach (DataRow event_ in events.Rows)
                        {
                            // The key is built from the trimmed Target and Operation, after
                            // renaming "Bug" to "Issue" and "MessageBoard" to "Message". For
                            // example, "Bug" and "Assign" give Notification_EventIssueAssign.
                            // "Event" with "Complete" has no preset key, so it is reported and
                            // skipped.
                            string target = Convert.ToString(event_["Target"]).Trim() == "Bug" ? "Issue" : Convert.ToString(event_["Target"]).Trim();
                            if (target == "MessageBoard") target = "Message";
                            string key = String.Format("Notification_Event{0}{1}", target, Convert.ToString(event_["Operation"]).Trim());
                            if (!budgetParameters.ContainsKey(key))
                            {
                                EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning, String.Format("The action {0} is not identified for notifications in {1} project, skipping", key, row["Name"]));
                                continue;
                            }
                            budgetParameters[key] = (int)NotificationEvent.Specified;
                        }

                        DataTable users = new DataTable();
                        FillTable(users,
@"SELECT * FROM NF_NotificationUsers WHERE NotificationID=@NotificationID", "@NotificationID", row2["NotificationID"], ep4DBConnection);

                        // Extra recipients are translated to new user IDs. Users missing from the
                        // map are reported and left out, and the list may be empty.
                        List<int> also = new List<int>();
                        foreach (DataRow user in users.Rows)
                        {
                            int notifiedUserID;
                            if (!UserImport.UserIDMatch.TryGetValue(Convert.ToInt32(user["UserID"]), out notifiedUserID))
                            {
                                EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning, String.Format("The user ID={0} is not identified for notifications in {1} project, skipping", user["UserID"], row["Name"]));
                                continue;
                            }
                            also.Add(notifiedUserID);
                        }
                        budgetParameters.Add("AlsoIncludeUsers", also);
                        // A notification rule whose name already exists in the project is reported
                        // and skipped, and the loop moves on to the next rule. Any other insert
                        // error is rethrown, even though the project itself has already been
                        // inserted.
                        try
                        {
                            CommonOperationsService.Insert(EntityClassesConfiguration.Instance["Notification"], budgetParameters);
                        }
                        catch (MessageRegistrationException mdnt)
                        {
                            if (mdnt.Message == "notifications_duplicate_name_error")
                                EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning, String.Format("The project '{0}' already have notification rule '{1}', skipping", row["Name"], row2["Title"]));
                            else throw;
                        }
                    }
                }
            );
        }

    }
}

/*
 * Copies roles from the old database into the new one, turning each role's XML permission list
 * into role flags and two permission sets. RunEntityImport passes every TT_Roles row to the
 * delegate here. Old ids 1, 2, 4, 5, 6 and 7 map onto built-in roles 1 to 6, whose records are
 * overwritten. A role with any other id named "Customer - Limited Access" is mapped onto the
 * default limited-access role without writing anything. Every other role is inserted as new. Each
 * outcome records the old id and the new id in RoleIDMatch. Permissions are read through
 * UpgraderHelper.GetPermission, which logs a warning and returns false for a missing entry.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Data;
using System.Xml;
using LogicSoftware.ZalteRex.Service.Role;
using LogicSoftware.Framework.Common.Configuration;
using LogicSoftware.Framework.Service;

namespace ZalteRex.DWizard.EP4Upgrade
{
    /// <summary>
    /// Provides methods to perfrom import of EP4 roles
    /// </summary>
    public static class RoleImport
    {
        /// <summary>
        /// Maps each old role id to its new id. Only ImportRoles fills it, and Dictionary.Add
        /// throws if the same old id is added twice.
        /// </summary>
        private static Dictionary<int, int> roleIDMatch = new Dictionary<int, int>();

        /// <summary>
        /// Gets the EP4->EP5 role id match lookup table
        /// </summary>
        /// <value>The role ID match.</value>
        public static Dictionary<int, int> RoleIDMatch
        {
            // Returns the live dictionary, so callers see every mapping added so far.
            get { return RoleImport.roleIDMatch; }
        }

        /// <summary>
        /// Performs import of roles from EP4 database
        /// </summary>
        /// <param name="ep4DBConnection"></param>
        public static void ImportRoles(SqlConnection ep4DBConnection)
        {
            // No preprocess delegate is given, so rows are handled in query order; "Name" labels a
            // failed row in the error log.
            UpgraderHelper.RunEntityImport(ep4DBConnection, "SELECT * FROM TT_Roles", "Role", "Name", null, delegate(DataRow row)
            {
                // paramSet collects the fields sent to Update or Insert at the end; CurrentUserID
                // is fixed at 1 for every role.
                Dictionary<string, object> paramSet = new Dictionary<string, object>();
                paramSet.Add("Role_Name", ServiceUtility.CorrectParameterValue(row["Name"]));
                paramSet.Add("Role_Description", ServiceUtility.CorrectParameterValue(row["Description"]));
                paramSet.Add("Role_HourlyRate", ServiceUtility.CorrectParameterValue(row["HourlyRate"]));
                paramSet.Add("CurrentUserID", 1);
                int roleId = 0;
                // The id is compared as text. Old id 3 has no case, so old ids 4 to 7 shift down
                // by one; for example, old 5 becomes built-in role 4.
                switch (row["RoleID"].ToString())
                {
                    case "1": roleId = 1;
                        break;
                    case "2": roleId = 2;
                        break;
                    case "4": roleId = 3;
                        break;
                    case "5": roleId = 4;
                        break;
                    case "6": roleId = 5;
                        break;
                    case "7": roleId = 6;
                        break;
                    // An unmatched id leaves roleId at 0, which later selects the insert path.
                    default:
                        // The name test is exact and case-sensitive. On a match, only the mapping
                        // is recorded, and the return skips all permission reading and writing.
                        if(row["Name"].ToString()=="Customer - Limited Access") // special case
                        {
                            roleIDMatch.Add(Convert.ToInt32(row["RoleID"]), RoleServiceUtility.DefaultLimitedAccessRoleId);
                            return;
                        }
                        break;
                }
                // LoadXml throws on malformed Security text; RunEntityImport catches the exception
                // and logs this role as not imported.
                XmlDocument permissionDoc=new XmlDocument();
                permissionDoc.LoadXml(row["Security"].ToString());

                // Both sets are added to paramSet before they are filled; since paramSet holds the
                // same dictionary objects, the later Adds still reach it.
                Dictionary<string, object> defaultPermissions = new Dictionary<string, object>();
                Dictionary<string, object> notMemberPermissions = new Dictionary<string, object>();
                paramSet.Add("defaultPermissions", defaultPermissions);
                paramSet.Add("notMemberPermissions",notMemberPermissions);
                // Names this role in any missing-permission warnings GetPermission logs; the value
                // stays until the next row replaces it.
                UpgraderHelper.PermissionGetContext = string.Format("Role '{0}'", row["Name"]);
                // Built-in role 1 always gets manage rights, whatever its XML says.
                paramSet.Add("Role_CanManage", UpgraderHelper.GetPermission(permissionDoc, "ManageUsers") || roleId == 1);
                paramSet.Add("Role_CanCreateGroupEvents", UpgraderHelper.GetPermission(permissionDoc, "AddGroupEvents"));
                // Any one of the five report rights grants report access. Because || stops at the
                // first true right, rights after it are not read and cannot log missing-entry
                // warnings.
                paramSet.Add("Role_CanAccessReports", UpgraderHelper.GetPermission(permissionDoc, "ShowSummaryReport") 
                    || UpgraderHelper.GetPermission(permissionDoc, "ShowBugReport")
                    || UpgraderHelper.GetPermission(permissionDoc, "ShowRequestReport")
                    || UpgraderHelper.GetPermission(permissionDoc, "ShowResourceReport")
                    || UpgraderHelper.GetPermission(permissionDoc, "ShowProjectReport"));
                paramSet.Add("Role_CanAccessCustomerReports", UpgraderHelper.GetPermission(permissionDoc, "ShowCustomerReport"));
                // The report-generator flag uses the same five rights plus ShowCustomerReport.
                paramSet.Add("Role_CanAccessReportGenerator", UpgraderHelper.GetPermission(permissionDoc, "ShowSummaryReport")
                    || UpgraderHelper.GetPermission(permissionDoc, "ShowBugReport")
                    || UpgraderHelper.GetPermission(permissionDoc, "ShowRequestReport")
                    || UpgraderHelper.GetPermission(permissionDoc, "ShowResourceReport")
                    || UpgraderHelper.GetPermission(permissionDoc, "ShowProjectReport")
                    || UpgraderHelper.GetPermission(permissionDoc, "ShowCustomerReport"));
                paramSet.Add("Role_CanAccessProjects", UpgraderHelper.GetPermission(permissionDoc, "ViewAllProjects"));
                paramSet.Add("Role_CanCreateProjects", UpgraderHelper.GetPermission(permissionDoc, "AddProjects"));
                
                ///////////////not Member permissions/////////////
                notMemberPermissions.Add("MemberPermission_CanAccessAllTasks", UpgraderHelper.GetPermission(permissionDoc, "ViewAllTasks"));
                // In the not-member set, the "All" flags come straight from the matching old
                // rights, with no view right required.
                notMemberPermissions.Add("MemberPermission_CanAccessAllIssues", UpgraderHelper.GetPermission(permissionDoc, "ViewAllBugs"));
                notMemberPermissions.Add("MemberPermission_CanAccessAllRequests", UpgraderHelper.GetPermission(permissionDoc, "ViewAllRequests"));
                notMemberPermissions.Add("MemberPermission_CanAccessAllTimeEntries", UpgraderHelper.GetPermission(permissionDoc, "ViewAllTimeEntries"));
                notMemberPermissions.Add("MemberPermission_CanEditProject", UpgraderHelper.GetPermission(permissionDoc, "EditAllProjects"));
                notMemberPermissions.Add("MemberPermission_CanEditAllTasks", UpgraderHelper.GetPermission(permissionDoc, "EditAllTasks"));
                notMemberPermissions.Add("MemberPermission_CanEditAllIssues", UpgraderHelper.GetPermission(permissionDoc, "EditAllBugs"));
                notMemberPermissions.Add("MemberPermission_CanEditAllRequests", UpgraderHelper.GetPermission(permissionDoc, "EditAllRequests"));
                // The assigned-item edit flags are always false in this set, whatever the XML
                // says.
                notMemberPermissions.Add("MemberPermission_CanEditAssignedTasks", false);
                notMemberPermissions.Add("MemberPermission_CanEditAssignedIssues", false);
                notMemberPermissions.Add("MemberPermission_CanEditAssignedRequests", false);
                // Editing all time entries comes from the view right, the same source as access;
                // no separate edit right is read.
                notMemberPermissions.Add("MemberPermission_CanEditAllTimeEntries", UpgraderHelper.GetPermission(permissionDoc, "ViewAllTimeEntries"));
                notMemberPermissions.Add("MemberPermission_CanCreateTasks", UpgraderHelper.GetPermission(permissionDoc, "AddTasks"));
                notMemberPermissions.Add("MemberPermission_CanCreateIssues", UpgraderHelper.GetPermission(permissionDoc, "AddBugs"));
                notMemberPermissions.Add("MemberPermission_CanCreateRequests", UpgraderHelper.GetPermission(permissionDoc, "AddRequests"));
                // Creating one's own time entries is always false in this set, while creating them
                // for others still depends on Assign and AddTimeEntries.
                notMemberPermissions.Add("MemberPermission_CanCreateTimeEntries", false);
                notMemberPermissions.Add("MemberPermission_CanCreateTimeEntriesForOther", UpgraderHelper.GetPermission(permissionDoc, "Assign") &&
                                                            UpgraderHelper.GetPermission(permissionDoc, "AddTimeEntries"));
                notMemberPermissions.Add("MemberPermission_CanDeleteProject", UpgraderHelper.GetPermission(permissionDoc, "DeleteAllProjects"));
                notMemberPermissions.Add("MemberPermission_CanDeleteAllTasks", UpgraderHelper.GetPermission(permissionDoc, "DeleteAllTasks"));
                notMemberPermissions.Add("MemberPermission_CanDeleteAllIssues", UpgraderHelper.GetPermission(permissionDoc, "DeleteAllBugs"));
                notMemberPermissions.Add("MemberPermission_CanDeleteAllRequests", UpgraderHelper.GetPermission(permissionDoc, "DeleteAllRequests"));
                notMemberPermissions.Add("MemberPermission_CanDeleteAssignedTasks", false);
                notMemberPermissions.Add("MemberPermission_CanDeleteAssignedIssues", false);
                notMemberPermissions.Add("MemberPermission_CanDeleteAssignedRequests", false);
                // Deleting all time entries needs both ViewAllTimeEntries and Assign.
                notMemberPermissions.Add("MemberPermission_CanDeleteAllTimeEntries", UpgraderHelper.GetPermission(permissionDoc, "ViewAllTimeEntries")&&
                                                            UpgraderHelper.GetPermission(permissionDoc, "Assign"));
                // Here manage comes from Assign alone; the default-set version below also needs
                // four edit flags.
                notMemberPermissions.Add("MemberPermission_CanManage", UpgraderHelper.GetPermission(permissionDoc, "Assign"));
                
                ///////////////default permissions/////////////
                defaultPermissions.Add("MemberPermission_CanAccessAllTasks", UpgraderHelper.GetPermission(permissionDoc, "ViewAllTasks") || roleId == 2);
                // Built-in role 2 gets access to all tasks, issues and requests in the default
                // set, whatever its XML says.
                defaultPermissions.Add("MemberPermission_CanAccessAllIssues", UpgraderHelper.GetPermission(permissionDoc, "ViewAllBugs") || roleId == 2);
                defaultPermissions.Add("MemberPermission_CanAccessAllRequests", UpgraderHelper.GetPermission(permissionDoc, "ViewAllRequests") || roleId == 2);
                defaultPermissions.Add("MemberPermission_CanAccessAllTimeEntries", UpgraderHelper.GetPermission(permissionDoc, "ViewAllTimeEntries"));
                defaultPermissions.Add("MemberPermission_CanEditProject", UpgraderHelper.GetPermission(permissionDoc, "EditOwnProjects"));
                // In the default set, an "All" edit right also needs the matching view right:
                // EditAllTasks on with ViewAllTasks off gives false, unless roleId is 2.
                defaultPermissions.Add("MemberPermission_CanEditAllTasks", (UpgraderHelper.GetPermission(permissionDoc, "EditAllTasks") && UpgraderHelper.GetPermission(permissionDoc, "ViewAllTasks")) || roleId == 2);
                defaultPermissions.Add("MemberPermission_CanEditAllIssues", (UpgraderHelper.GetPermission(permissionDoc, "EditAllBugs") && UpgraderHelper.GetPermission(permissionDoc, "ViewAllBugs")) || roleId == 2);
                defaultPermissions.Add("MemberPermission_CanEditAllRequests", (UpgraderHelper.GetPermission(permissionDoc, "EditAllRequests") && UpgraderHelper.GetPermission(permissionDoc, "ViewAllRequests")) || roleId == 2);
                // Reads back the entry added just above, so "edit all" implies "edit assigned";
                // the entries must keep this order or the lookup throws KeyNotFoundException.
                defaultPermissions.Add("MemberPermission_CanEditAssignedTasks", UpgraderHelper.GetPermission(permissionDoc, "EditOwnTasks") || roleId == 2 ||
                                                            (bool)defaultPermissions["MemberPermission_CanEditAllTasks"]);
                defaultPermissions.Add("MemberPermission_CanEditAssignedIssues", UpgraderHelper.GetPermission(permissionDoc, "EditOwnBugs") || roleId == 2 ||
                                                            (bool)defaultPermissions["MemberPermission_CanEditAllIssues"]);
                defaultPermissions.Add("MemberPermission_CanEditAssignedRequests", UpgraderHelper.GetPermission(permissionDoc, "EditOwnRequests") || roleId == 2 ||
                                                            (bool)defaultPermissions["MemberPermission_CanEditAllRequests"]);
                defaultPermissions.Add("MemberPermission_CanEditAllTimeEntries", UpgraderHelper.GetPermission(permissionDoc, "ViewAllTimeEntries"));
                defaultPermissions.Add("MemberPermission_CanCreateTasks", UpgraderHelper.GetPermission(permissionDoc, "AddTasks"));
                defaultPermissions.Add("MemberPermission_CanCreateIssues", UpgraderHelper.GetPermission(permissionDoc, "AddBugs"));
                defaultPermissions.Add("MemberPermission_CanCreateRequests", UpgraderHelper.GetPermission(permissionDoc, "AddRequests"));
                defaultPermissions.Add("MemberPermission_CanCreateTimeEntries", UpgraderHelper.GetPermission(permissionDoc, "AddTimeEntries"));
                // The default set needs three rights to create time entries for others, one more
                // than the not-member set.
                defaultPermissions.Add("MemberPermission_CanCreateTimeEntriesForOther", UpgraderHelper.GetPermission(permissionDoc, "Assign") &&
                                                            UpgraderHelper.GetPermission(permissionDoc, "AddTimeEntries") && UpgraderHelper.GetPermission(permissionDoc, "ViewAllTimeEntries"));
                defaultPermissions.Add("MemberPermission_CanDeleteProject", UpgraderHelper.GetPermission(permissionDoc, "DeleteOwnProjects"));
                defaultPermissions.Add("MemberPermission_CanDeleteAllTasks", UpgraderHelper.GetPermission(permissionDoc, "DeleteAllTasks") && UpgraderHelper.GetPermission(permissionDoc, "ViewAllTasks"));
                defaultPermissions.Add("MemberPermission_CanDeleteAllIssues", UpgraderHelper.GetPermission(permissionDoc, "DeleteAllBugs") && UpgraderHelper.GetPermission(permissionDoc, "ViewAllBugs"));
                defaultPermissions.Add("MemberPermission_CanDeleteAllRequests", UpgraderHelper.GetPermission(permissionDoc, "DeleteAllRequests") && UpgraderHelper.GetPermission(permissionDoc, "ViewAllRequests"));
                // Same read-back as the edit flags: "delete all" implies "delete assigned", so the
                // "All" delete entries must be added first.
                defaultPermissions.Add("MemberPermission_CanDeleteAssignedTasks", UpgraderHelper.GetPermission(permissionDoc, "DeleteOwnTasks") ||
                                                            (bool)defaultPermissions["MemberPermission_CanDeleteAllTasks"]);
                defaultPermissions.Add("MemberPermission_CanDeleteAssignedIssues", UpgraderHelper.GetPermission(permissionDoc, "DeleteOwnBugs") ||
                                                            (bool)defaultPermissions["MemberPermission_CanDeleteAllIssues"]);
                defaultPermissions.Add("MemberPermission_CanDeleteAssignedRequests", UpgraderHelper.GetPermission(permissionDoc, "DeleteOwnRequests") ||
                                                            (bool)defaultPermissions["MemberPermission_CanDeleteAllRequests"]);
                defaultPermissions.Add("MemberPermission_CanDeleteAllTimeEntries", UpgraderHelper.GetPermission(permissionDoc, "ViewAllTimeEntries") &&
                                                            UpgraderHelper.GetPermission(permissionDoc, "Assign"));
                // True only when Assign is on and all four edit flags computed above are true, so
                // it depends on those entries already being present.
                defaultPermissions.Add("MemberPermission_CanManage", UpgraderHelper.GetPermission(permissionDoc, "Assign") &&
                    (bool)defaultPermissions["MemberPermission_CanEditProject"] && (bool)defaultPermissions["MemberPermission_CanEditAllTasks"] &&
                    (bool)defaultPermissions["MemberPermission_CanEditAllIssues"] && (bool)defaultPermissions["MemberPermission_CanEditAllRequests"]);
                // A non-zero roleId means a built-in role is updated in place; otherwise a new
                // role is inserted.
                if(roleId!=0)
                {
                    // Looks up the existing built-in role to reuse its two permission-set ids;
                    // Rows[0] throws if no such row exists, and RunEntityImport then logs the role
                    // as failed.
                    DataRow matchRow = CommonOperationsService.Select(EntityClassesConfiguration.Instance["Role"], UpgraderHelper.GenerateParameterList("b_Role_RoleID_Equal", roleId)).Tables[0].Rows[0];
                    paramSet.Add("Role_RoleID", roleId);
                    // The existing permission-set ids are sent with the update; the default-set id
                    // may be null, and the member id is converted to int.
                    paramSet.Add("Role_DefaultMemberPermissionID", (int?)ServiceUtility.CorrectParameterValue(matchRow["Role_DefaultMemberPermissionID"]));
                    paramSet.Add("Role_MemberPermissionID", Convert.ToInt32(matchRow["Role_MemberPermissionID"]));
                    CommonOperationsService.Update(EntityClassesConfiguration.Instance["Role"], paramSet, null); //NOTE: we overwrite permissions of default roles
                    // The mapping is added only after Update returns, so a failed update leaves
                    // this old id unmapped.
                    roleIDMatch.Add(Convert.ToInt32(row["RoleID"]), roleId);
                }
                else
                {
                    // A new role sends null for both permission-set ids.
                    paramSet.Add("Role_DefaultMemberPermissionID", null);
                    paramSet.Add("Role_MemberPermissionID", null);
                    // Insert's return value is taken as the new role's id and recorded against the
                    // old id.
                    int newroleId = CommonOperationsService.Insert(EntityClassesConfiguration.Instance["Role"], paramSet);
                    roleIDMatch.Add(Convert.ToInt32(row["RoleID"]), newroleId);
                }
                    
            });
        }
    }
}

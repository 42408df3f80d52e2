/*
 * Copies EP4 custom field definitions from MD_Fields and records, for each target entity, which
 * new field name stands for which EP4 column. Rows with EntityID 1 become one project field. Rows
 * with EntityID 2 become three fields, for entity IDs 2, 4 and 3, which fill the task, issue and
 * request maps. TaskImport uses these maps to copy each task's custom values, so this import must
 * run first. The two local name lists keep display names unique within the project group and
 * within the group of all other entities.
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
    public static class CustomFieldsImport
    {
        /// <summary>
        /// Maps the new field name, as read back from the insert parameters, to the EP4 FieldName
        /// column. Any row whose EntityID is not 2 lands here.
        /// </summary>
        private static Dictionary<string, string> projectCustomFields = new Dictionary<string, string>();
        public static Dictionary<string, string> ProjectCustomFields
        {
            get { return CustomFieldsImport.projectCustomFields; }
        }
        private static Dictionary<string, string> taskCustomFields = new Dictionary<string, string>();
        public static Dictionary<string, string> TaskCustomFields
        {
            get { return CustomFieldsImport.taskCustomFields; }
        }
        private static Dictionary<string, string> issueCustomFields = new Dictionary<string, string>();
        public static Dictionary<string, string> IssueCustomFields
        {
            get { return CustomFieldsImport.issueCustomFields; }
        }
        private static Dictionary<string, string> requestCustomFields = new Dictionary<string, string>();
        public static Dictionary<string, string> RequestCustomFields
        {
            get { return CustomFieldsImport.requestCustomFields; }
        }

        /// <summary>
        /// Transfers all custom fields from EP4 DB to EP DB
        /// </summary>
        /// <param name="ep4DBConnection">EP4 database connection</param>
        public static void ImportCustomFields(SqlConnection ep4DBConnection)
        {
            List<string> projectFieldDisplayNames = new List<string>();
            List<string> taskFieldDiplayNames = new List<string>();

            UpgraderHelper.RunEntityImport(
                ep4DBConnection,
                @"SELECT * FROM MD_Fields", 
                "CustomField", "DisplayName", null,
                delegate(DataRow row)
                {
                    int ei = Convert.ToInt32(row["EntityID"]);
                    Dictionary<string, object> hi = new Dictionary<string, object>();
                    hi.Add("CurrentUserID", 1);
                    string dn = row["DisplayName"].ToString();
                    // Only EntityID 1 uses the project list; every other value, not only 2, checks
                    // the task list. Example: three rows named 'Cost' for entity 2 get 'Cost',
                    // 'Cost Copy' and 'Cost Copy Copy'.
                    if (ei == 1)
                    {
                        while (projectFieldDisplayNames.Contains(dn))
                        {
                            dn += " Copy";
                        }
                        projectFieldDisplayNames.Add(dn);
                    }
                    else
                    {
                        while (taskFieldDiplayNames.Contains(dn))
                        {
                            dn += " Copy";
                        }
                        taskFieldDiplayNames.Add(dn);
                    }
                    hi.Add("CustomField_DisplayName", ServiceUtility.CorrectParameterValue(dn));
                    hi.Add("CustomField_FieldDataTypeID", ServiceUtility.CorrectParameterValue(row["DataType"]));
                    hi.Add("CustomField_EntityID", ei);
                    CommonOperationsService.Insert(
                        EntityClassesConfiguration.Instance["CustomField"], hi);
                    if (ei == 2)
                    {
                        // CustomField_FieldName is never set in this code, so it has to be placed
                        // into hi by the preceding Insert; it is read here as the new field name.
                        taskCustomFields.Add(hi["CustomField_FieldName"].ToString(), row["FieldName"].ToString());

                        // Removed before the next Insert so that the issue copy, and then the
                        // request copy, get their own field names instead of reusing the task
                        // copy's. All three copies share the display name and data type.
                        hi.Remove("CustomField_FieldName");
                        hi["CustomField_EntityID"] = 4;
                        CommonOperationsService.Insert(
                            EntityClassesConfiguration.Instance["CustomField"], hi);
                        issueCustomFields.Add(hi["CustomField_FieldName"].ToString(), row["FieldName"].ToString());

                        hi.Remove("CustomField_FieldName");
                        hi["CustomField_EntityID"] = 3;
                        CommonOperationsService.Insert(
                            EntityClassesConfiguration.Instance["CustomField"], hi);
                        requestCustomFields.Add(hi["CustomField_FieldName"].ToString(), row["FieldName"].ToString());
                    }
                    else
                    {
                        projectCustomFields.Add(hi["CustomField_FieldName"].ToString(), row["FieldName"].ToString());
                    }
                });
        }
    }
}

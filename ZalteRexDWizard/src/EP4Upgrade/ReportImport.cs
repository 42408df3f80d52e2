/*
 * Converts report templates read from the EP4 database into Report entities. ReportFieldsMatch
 * builds a per-datasource map from lowercased EP4 field names to column aliases in the new views,
 * and ImportReports uses it for every template field. ImportReports passes a template query and a
 * delegate to UpgraderHelper.RunEntityImport. The delegate resolves the template's datasource,
 * reads its fields, maps each one to a view field, builds a ReportInfo and inserts the serialized
 * result as a Report. Unmappable fields produce warnings on EP4UpgradeForm instead of stopping the
 * import. The datasource numbers 1, 2, 6, 8 and 10 must match between the switch in ImportReports
 * and the keys of the map.
 */
using System;
using System.Data.SqlClient;
using System.Data;
using System.Collections.Generic;
using LogicSoftware.Framework.Common.Configuration;
using LogicSoftware.Framework.Common;
using LogicSoftware.Framework.Web.Reports;
using LogicSoftware.Framework.Service;

namespace ZalteRex.DWizard.EP4Upgrade
{
    public static class ReportImport
    {
        /// <summary>
        /// Backing cache for ReportFieldsMatch; it stays null until the property is first read and
        /// is reused afterwards.
        /// </summary>
        static Dictionary<int, Dictionary<string, string>> reportFieldsMatch;
        /// <summary>
        /// Outer key is the datasource number (1 projects, 2 tasks, 6 bugs, 8 requests, 10 time
        /// entries, as chosen in ImportReports); inner key is the lowercased EP4 field name and the
        /// value is the view alias. The map is built once, so CustomFieldsImport's custom field
        /// dictionaries must already be filled when this is first read; custom fields added later
        /// are not picked up.
        /// </summary>
        public static Dictionary<int, Dictionary<string, string>> ReportFieldsMatch
        {
            get
            {
                // Lazy build on first access; every later call returns the same dictionaries.
                if (reportFieldsMatch == null)
                {
                    reportFieldsMatch = new Dictionary<int, Dictionary<string, string>>();
                    // project columns
                    Dictionary<string, string> projectColumnsMatch = new Dictionary<string, string>();
                    projectColumnsMatch.Add("projectid", "Project_ProjectID");
                    projectColumnsMatch.Add("name", "Project_Name");
                    projectColumnsMatch.Add("description", "Project_Description");
                    projectColumnsMatch.Add("estcompletiondate", "Project_EndDate");
                    projectColumnsMatch.Add("creationdate", "Project_StartDate");
                    projectColumnsMatch.Add("estduration", "Project_EstimatedHours");
                    projectColumnsMatch.Add("statusname", "ProjectStatus_Name");
                    projectColumnsMatch.Add("priorityname", "Priority_Name");
                    projectColumnsMatch.Add("customer", "Customer_Name");

                    // Custom field keys are lowercased to match the lowercased lookup in
                    // ImportReports, while the alias keeps the original casing, e.g. "Budget"
                    // becomes key "budget" and alias "Project_Budget". Dictionary.Add throws if a
                    // lowercased name equals a fixed key such as "description" or another custom
                    // field differing only in case.
                    foreach (string customField in CustomFieldsImport.ProjectCustomFields.Keys)
                    {
                        string customFieldName = customField;
                        projectColumnsMatch.Add(customFieldName.ToLower(), "Project_" + customFieldName);
                    }

                    // Project fields are stored under datasource 1, the number ImportReports
                    // assigns to InternalID "projects".
                    reportFieldsMatch.Add(1, projectColumnsMatch);

                    // assignment columns
                    Dictionary<string, string> assignmentColumnsMatch = new Dictionary<string, string>();
                    assignmentColumnsMatch.Add("taskid", "Task_TaskID");
                    assignmentColumnsMatch.Add("description", "Task_Description");
                    assignmentColumnsMatch.Add("startdate", "Task_StartDate");
                    assignmentColumnsMatch.Add("estcompletiondate", "Task_EndDate");
                    assignmentColumnsMatch.Add("estduration", "Task_EstimatedHours");
                    assignmentColumnsMatch.Add("title", "Task_Name");
                    assignmentColumnsMatch.Add("projectname", "Project_Name");
                    assignmentColumnsMatch.Add("statusname", "TaskStatus_Name");
                    assignmentColumnsMatch.Add("categoryname", "Category_Name");
                    assignmentColumnsMatch.Add("priorityname", "Priority_Name");
                    assignmentColumnsMatch.Add("tasktypename", "TaskType_Name");
                    assignmentColumnsMatch.Add("customer", "Customer_Name");

                    // Task custom fields map to "Task_" plus the name, with no suffix, e.g.
                    // "Effort" gives "Task_Effort".
                    foreach (string customField in CustomFieldsImport.TaskCustomFields.Keys)
                    {
                        string customFieldName = customField;
                        assignmentColumnsMatch.Add(customFieldName.ToLower(), "Task_" + customFieldName);
                    }

                    reportFieldsMatch.Add(2, assignmentColumnsMatch);

                    // issue columns
                    Dictionary<string, string> issueColumnsMatch = new Dictionary<string, string>();
                    issueColumnsMatch.Add("taskid", "Task_TaskID");
                    issueColumnsMatch.Add("description", "Task_Description");
                    issueColumnsMatch.Add("priorityname", "Priority_Name");
                    issueColumnsMatch.Add("startdate", "Task_StartDate");
                    issueColumnsMatch.Add("projectname", "Project_Name");
                    issueColumnsMatch.Add("bugtypename", "IssueType_Name");
                    issueColumnsMatch.Add("statusname", "TaskStatus_Name");
                    issueColumnsMatch.Add("customer", "Customer_Name");


                    // Issue custom fields get an "I" suffix on the alias, e.g. "Severity" maps key
                    // "severity" to "Task_SeverityI", so they stay separate from task and request
                    // fields of the same name.
                    foreach (string customField in CustomFieldsImport.IssueCustomFields.Keys)
                    {
                        string customFieldName = customField;
                        issueColumnsMatch.Add(customFieldName.ToLower(), "Task_" + customFieldName + "I");
                    }

                    reportFieldsMatch.Add(6, issueColumnsMatch);

                    // request columns
                    Dictionary<string, string> requestColumnsMatch = new Dictionary<string, string>();
                    requestColumnsMatch.Add("taskid", "Task_TaskID");
                    requestColumnsMatch.Add("description", "Task_Description");
                    requestColumnsMatch.Add("startdate", "Task_StartDate");
                    requestColumnsMatch.Add("projectname", "Project_Name");
                    requestColumnsMatch.Add("statusname", "TaskStatus_Name");
                    requestColumnsMatch.Add("customer", "Customer_Name");

                    foreach (string customField in CustomFieldsImport.RequestCustomFields.Keys)
                    {
                        string customFieldName = customField;
                        // Request custom fields get an "R" suffix, e.g. "Source" maps to
                        // "Task_SourceR".
                        requestColumnsMatch.Add(customFieldName.ToLower(), "Task_" + customFieldName + "R");
                    }

                    reportFieldsMatch.Add(8, requestColumnsMatch);

                    // time entries
                    Dictionary<string, string> timeEntryColumnsMatch = new Dictionary<string, string>();
                    timeEntryColumnsMatch.Add("entrylogid", "TimeEntry_TimeEntryID");
                    timeEntryColumnsMatch.Add("description", "TimeEntry_Description");
                    timeEntryColumnsMatch.Add("duration", "TimeEntry_Duration");
                    timeEntryColumnsMatch.Add("entrydate", "TimeEntry_EntryDate");
                    timeEntryColumnsMatch.Add("billable", "TimeEntry_Billable");
                    timeEntryColumnsMatch.Add("projectname", "Project_Name");
                    timeEntryColumnsMatch.Add("userdisplayname", "User_Name");
                    timeEntryColumnsMatch.Add("tasktitle", "Task_Name");
                    timeEntryColumnsMatch.Add("categoryname", "Category_Name");
                    timeEntryColumnsMatch.Add("customer", "Customer_Name");

                    // Time entries have no custom field loop, so only the ten fixed fields can be
                    // mapped for datasource 10.
                    reportFieldsMatch.Add(10, timeEntryColumnsMatch);
                }

                return reportFieldsMatch;
            }
        }

        /// <summary>
        /// Needs an open connection to the EP4 database; the delegate also queries template fields
        /// over it while the import runs.
        /// </summary>
        public static void ImportReports(SqlConnection ep4DBConnection)
        {
            // The join keeps only templates with a matching data source and adds its InternalID,
            // which the delegate uses to choose the datasource number; ordering by TemplateID
            // keeps the import order stable.
            UpgraderHelper.RunEntityImport(ep4DBConnection, "SELECT RG_Template.*, RG_Datasource.InternalID FROM RG_Template, RG_DataSource WHERE RG_DataSource.DatasourceID=RG_Template.DatasourceID ORDER BY TemplateID",
                "Report", "Name", null,
                delegate(DataRow row)
                {
                    int entityDataSource;
                    // Maps the EP4 data source code to the ReportDataSource ID used as both the
                    // entity filter and the ReportFieldsMatch key. An unknown code throws, so one
                    // unrecognised template aborts with an exception instead of a warning.
                    switch (row["InternalID"].ToString())
                    {
                        case "projects": entityDataSource = 1; break;
                        case "tasks": entityDataSource = 2; break;
                        case "bugs": entityDataSource = 6; break;
                        case "requests": entityDataSource = 8; break;
                        case "timeentries": entityDataSource = 10; break;

                        default: throw new InvalidOperationException(string.Format("The datasource {0} is not identified", row["DatasourceID"]));
                    }

                    Dictionary<string, object> r = new Dictionary<string, object>();
                    r.Add("b_ReportDataSource_ReportDataSourceID_Equal", entityDataSource);
                    // Loads the target data source entity by ID; Rows[0] needs at least one
                    // matching row, otherwise the indexer throws.
                    DataRow entityRow = CommonOperationsService.Select(EntityClassesConfiguration.Instance["ReportDataSource"], r).Tables[0].Rows[0];

                    // Starts from the Report entity's default field values. Keys added with Add
                    // must not already be among the defaults or Add throws, while
                    // Report_ReportDataSourceID uses the indexer and overwrites any default.
                    Dictionary<string, object> reportFields = CommonOperationsService.QueryDefaultFieldValues(EntityClassesConfiguration.Instance["Report"], null, null, null);
                    reportFields.Add("CurrentUserID", 1);

                    reportFields["Report_ReportDataSourceID"] = entityDataSource;
                    reportFields.Add("Report_Name", row["Name"]);
                    reportFields.Add("Report_FontName", string.Empty);
                    reportFields.Add("Report_FontSize", string.Empty);
                    reportFields.Add("Report_IsFontBold", false);
                    reportFields.Add("Report_IsFontItalic", false);
                    reportFields.Add("Report_IsFontUnderline", false);

                    ReportInfo ri = new ReportInfo();
                    // The data source entity names the view whose fields the report columns must
                    // resolve against.
                    ri.ViewName = entityRow["ReportDataSource_ViewName"].ToString();

                    DataTable columns = new DataTable();
                    // Reads the template's fields in TemplateFieldID order, which becomes the
                    // column order and the Priority numbering below.
                    SqlDataAdapter columnsAdapter = new SqlDataAdapter("SELECT * FROM RG_TemplateField WHERE TemplateID=@TemplateID ORDER BY TemplateFieldID", ep4DBConnection);
                    columnsAdapter.SelectCommand.Parameters.AddWithValue("@TemplateID", row["TemplateID"]);
                    columnsAdapter.Fill(columns);

                    // The view definition from ViewsConfiguration is used to resolve each mapped
                    // alias to a FieldClass.
                    ViewClass dataSource = ViewsConfiguration.Instance[ri.ViewName];

                    // Counts only columns actually added, so priorities stay contiguous: fields A,
                    // B (skipped), C give priorities 0 and 1.
                    int priority = 0;
                    foreach (DataRow column in columns.Rows)
                    {
                        ReportColumnInfo rci = new ReportColumnInfo();

                        // Checked for each column, but it can only fail if the switch above yields
                        // a number missing from the map.
                        if (!ReportImport.ReportFieldsMatch.ContainsKey(entityDataSource))
                        {
                            throw new InvalidOperationException(string.Format("The datasource ID={0} is not configured", entityDataSource));
                        }

                        string fieldAlias;
                        // Lookup is case-insensitive through ToLower, e.g. "EstDuration" in a
                        // tasks template becomes "estduration" and maps to "Task_EstimatedHours".
                        // Unknown names are skipped with a warning.
                        if (!ReportImport.ReportFieldsMatch[entityDataSource].TryGetValue(column["FieldName"].ToString().ToLower(), out fieldAlias))
                        {
                            EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning,
                                string.Format("The field '{0}' in datasource ID={1} is not found, skipping", column["FieldName"], entityDataSource));
                            continue;
                        }

                        if (fieldAlias.Length == 0)
                        {
                            EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning,
                                string.Format("The columm '{0}' in report '{1}' is not included in ZalteRex. NET 5 datasource, skipped", column["FieldName"], row["Name"]));
                            continue;
                        }

                        // An alias may be in the map yet absent from the configured view, for
                        // example a custom field not present in that view; such columns are
                        // skipped.
                        FieldClass fieldClass = dataSource.FindFieldByAlias(fieldAlias);

                        if (fieldClass == null)
                        {
                            EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning,
                                string.Format("The field '{0}' is not found in view '{1}', skipping", fieldAlias, dataSource.Name));
                            continue;
                        }

                        // Width comes from the new field's descriptor, not from the EP4 template.
                        rci.Width = fieldClass.Descriptor.DefaultWidth;
                        rci.Priority = priority++;
                        rci.DisplayName = column["DisplayName"].ToString();
                        rci.Name = fieldClass.Alias;
                        // A column is filterable only when its field has a non-empty Expression.
                        rci.CanBeFiltered = !string.IsNullOrEmpty(fieldClass.Expression);
                        rci.AggregateSum = false;
                        rci.IsVisible = true;

                        ReportColumnFilterTypeCode filterTypeCode = ReportColumnFilterTypeCode.NoFilter;
                        // EP4 filter codes 0 to 3 map to NoFilter, Text, List and Date, e.g. 2
                        // gives List; any other value, such as 7, logs a warning and keeps
                        // NoFilter.
                        switch (Convert.ToInt32(column["DefaultFilter"]))
                        {
                            case 0: filterTypeCode = ReportColumnFilterTypeCode.NoFilter; break;
                            case 1: filterTypeCode = ReportColumnFilterTypeCode.Text; break;
                            case 2: filterTypeCode = ReportColumnFilterTypeCode.List; break;
                            case 3: filterTypeCode = ReportColumnFilterTypeCode.Date; break;
                            default: EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning, string.Format("The filter {0} for column '{1}' in report '{2}' is not identified, assuming no filter", column["DefaultFilter"], column["FieldName"], row["Name"])); break;
                        }

                        rci.Filter = filterTypeCode;
                        rci.Align = System.Web.UI.WebControls.HorizontalAlign.NotSet;
                        switch (Convert.ToInt32(column["DefaultFilter"]))
                        {
                            case 0: rci.Align = System.Web.UI.WebControls.HorizontalAlign.NotSet; break;
                            case 1: rci.Align = System.Web.UI.WebControls.HorizontalAlign.Left; break;
                            case 2: rci.Align = System.Web.UI.WebControls.HorizontalAlign.Center; break;
                            case 3: rci.Align = System.Web.UI.WebControls.HorizontalAlign.Right; break;
                        }

                        // EP4 datatype codes 0 to 4 map to Boolean, String, Int32, DateTime and
                        // Decimal; any other code falls back to Int32 without a warning.
                        switch (Convert.ToInt32(column["Datatype"]))
                        {
                            case 0: rci.DataType = DataType.Boolean; break;
                            case 1: rci.DataType = DataType.String; break;
                            case 2: rci.DataType = DataType.Int32; break;
                            case 3: rci.DataType = DataType.DateTime; break;
                            case 4: rci.DataType = DataType.Decimal; break;
                            default: rci.DataType = DataType.Int32; break;
                        }

                        ri.Columns.Add(rci);
                    }

                    // The assembled columns are stored as serialized text in
                    // Report_ColumnsInformation, and only columns that passed every mapping check
                    // are included.
                    reportFields["Report_ColumnsInformation"] = ReportCustomizationDataSource.SerializeReportInfo(ri);

                    // Inserts one Report per template row; a template whose fields were all
                    // skipped still gets a report with no columns.
                    CommonOperationsService.Insert(EntityClassesConfiguration.Instance["Report"], reportFields);
                }
                );
        }
    }
}

/*
 * Creates a new target database, seeds it with defaults, then copies data from an older database
 * into it on a background thread while a modal log window shows progress. UpgradeEP4 runs on the
 * calling thread. It saves the source connection string before switching the options to the new
 * database name, creates and seeds the target, and points SqlConnectionManager at it. It then
 * starts the worker and blocks in ShowDialog. DoUpgrade waits for the form to be shown, runs the
 * entity imports in a fixed order over one open source connection, logs the outcome, and hands
 * control back to the form's thread through CompletionHold.
 */
using System;
using System.Data.SqlClient;
using System.Threading;
using System.Windows.Forms;
using ZalteRex.DWizard.Helpers;
using ZalteRex.DWizard.Helpers.Database;
using LogicSoftware.Framework.DataAccess;

namespace ZalteRex.DWizard.EP4Upgrade
{
    /// <summary>
    /// Provides methods to upgrade database from version 4 to the version stated in current product manifest
    /// </summary>
    public static class EP4DBUpgrader
    {
        /// <summary>
        /// Source connection string. UpgradeEP4 writes it before starting the worker, and DoUpgrade
        /// reads it.
        /// </summary>
        private static string ep4ConnectionString;

        /// <summary>
        /// Performs upgrade of datasource specified
        /// </summary>
        /// <param name="options">SqlServer connection options</param>
        /// <param name="ep5DBName">Name of DB to upgrade to version 5</param>
        public static void UpgradeEP4(SqlServerOptions options, string ep5DBName)
        {
            WebConfigHelper.GenerateNewMachineKey();

            // Built before the next line overwrites Database, so it still names the source
            // database rather than the new one.
            ep4ConnectionString = options.BuildConnectionString();
            options.Database = ep5DBName;
            // A false result is reported as "already exists" and stops the upgrade before any
            // defaults or data are written.
            if (!SqlHelper.CreateDatabase(options, Resourcer.GetStringResource("CreateDB.sql"), Selection.AllowDuplicateTaskNames))
            {
                throw new InvalidOperationException("Looks like database with '" + ep5DBName + "' already exists");
            }

            //add some database defaults
            SqlHelper.ExecuteBatch(options, Resourcer.GetStringResource("FillDefaultData.sql"));

            // set the connection string
            SqlConnectionManager.ConnectionString = options.BuildConnectionString();

            // The import runs off the calling thread so the dialog shown below stays responsive;
            // the thread is never joined, and this method ends when ShowDialog returns.
            Thread importThread = new Thread(new ThreadStart(DoUpgrade));
            importThread.Start();

            // Attaching the handler after the thread has started still works: the worker blocks on
            // logFormShown, and Shown cannot fire before ShowDialog below.
            EP4UpgradeForm.Instance.Shown += (Sender, e) =>
                                                 {
                                                     logFormShown.Set();
                                                 };

            // Blocks until DialogResult is set, either by CompletionHold when nothing important
            // was logged or by the Done button.
            EP4UpgradeForm.Instance.ShowDialog();
            EP4UpgradeForm.Instance.Dispose();
        }


        /// <summary>
        /// Starts unset. The Shown handler sets it, and WaitOne in DoUpgrade resets it
        /// automatically when it releases the worker.
        /// </summary>
        private static AutoResetEvent logFormShown = new AutoResetEvent(false);

        private static void DoUpgrade()
        {
            // AddMessage and SetProgress use Invoke on the form, which needs its window to exist,
            // so no import starts until the form is on screen.
            logFormShown.WaitOne();
            try
            {
            // One connection is opened here and passed to every import step in turn.
            using (SqlConnection connection = new SqlConnection(ep4ConnectionString))
            {
                connection.Open();
                
                // Roles go first; RoleImport records each old role id against its new id in
                // RoleIDMatch as it runs.
                EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Information, "Importing roles");
                RoleImport.ImportRoles(connection);

                EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Information, "Importing customers");
                CustomerImport.ImportCustomers(connection);
                
                EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Information, "Importing users");
                // Because this is a Warning, AddMessage also stores it among the important
                // messages, so CompletionHold always finds at least one and keeps the dialog open
                // for review.
                EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning, "Please note that changes in security system will require resetting all users' passwords, including Administrator user. They will be reset to users' login names");
                UserImport.ImportUsers(connection);
                
                EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Information, "Importing categories");
                CategoryImport.ImportCategories(connection);

                EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Information, "Importing issue types");
                IssueTypeImport.ImportIssueTypes(connection);

                EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Information, "Importing priorities");
                PriorityImport.ImportPriorities(connection);

                EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Information, "Importing statuses");
                StatusImport.ImportStatuses(connection);

                EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Information, "Importing events");
                EventImport.ImportEvents(connection);

                EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Information, "Importing custom fields");
                CustomFieldsImport.ImportCustomFields(connection);

                EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Information, "Importing reports");
                ReportImport.ImportReports(connection);

                EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Information, "Importing projects");
                ProjectImport.ImportProjects(connection);

                EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Information, "Importing tasks");
                TaskImport.ImportTasks(connection);

                EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Information, "Importing task dependencies");
                // Dependencies are imported in a separate pass after the task import call returns.
                TaskImport.ImportTaskDepencencies(connection);

                EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Information, "Importing time entries");
                TimeEntryImport.ImportTimeEntries(connection);

                EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Information, "Importing messages");
                MessageImport.ImportMessages(connection);

                connection.Close();
            }
            }
            catch (Exception ex)
            {
                // Any exception that escapes an import step skips all remaining steps; it is
                // logged as a Warning, so the dialog stays open showing it.
                EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning, "Upgrade failed: " + ex.Message);
            }
            // Reached on both the success and the failure path.
            EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Information, "Upgrade ended");
            // CompletionHold changes controls and DialogResult, so it is marshalled onto the
            // form's thread; Invoke blocks the worker until it returns.
            EP4UpgradeForm.Instance.Invoke(new MethodInvoker(EP4UpgradeForm.Instance.CompletionHold));
        }
    }
}

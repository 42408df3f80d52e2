using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Xml;
using LogicSoftware.Framework.Common.Configuration;
using LogicSoftware.Framework.Service;

namespace ZalteRex.DWizard.EP4Upgrade
{
    /// <summary>
    /// Acts as container class for helper methods used by import routines
    /// </summary>
    internal static class UpgraderHelper
    {
        /// <summary>
        /// String getting context information for definitive log message on permission get failure
        /// </summary>
        public static string PermissionGetContext = "undefined";

        /// <summary>
        /// Gets the permission value from given XML document
        /// </summary>
        /// <param name="permissionDoc">The permission doc.</param>
        /// <param name="permissionName">Name of the permission.</param>
        /// <returns></returns>
        public static bool GetPermission(XmlDocument permissionDoc, string permissionName)
        {
            // The name is placed straight into the XPath, so a name with an apostrophe breaks the
            // expression.
            XmlNode node = permissionDoc.SelectSingleNode(string.Format("security/right[@name='{0}']", permissionName));
            if(node==null)
            {
                // A missing right is logged as a warning and treated as off rather than failing
                // the row.
                EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning, string.Format("No permission '{0}' found for {1}, assuming permission is off",
                    permissionName, PermissionGetContext));
                return false;
            }
            XmlAttribute valueAttribute = node.Attributes["value"];
            if(valueAttribute==null)
            {
                EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Warning, string.Format("No value attribute for permission '{0}' found for {1}, assumung permission is off",
                    permissionName, PermissionGetContext));
                return false;
            }
            // Only "on", in any letter case, grants the permission; every other value denies it.
            return valueAttribute.Value.ToLower() == "on";
        }

        /// <summary>
        /// Generates the parameter list hashtable to be used with LS Entity Services
        /// </summary>
        /// <param name="namesAndValues">The names and values.</param>
        /// <returns></returns>
        public static Dictionary<string, object> GenerateParameterList(params object[] namesAndValues)
        {
            // Odd length is rejected because items pair as name, value; e.g. ("a", 1, "b", 2)
            // yields two entries.
            if((namesAndValues.GetLength(0) & 1) != 0) //we get uneven number of elements
                throw new System.ArgumentException("List should be even in length","namesAndValues");

            Dictionary<string, object> result = new Dictionary<string, object>();

            int i = 0;
            while (i < namesAndValues.GetLength(0)) {
                // Both post-increments run left to right, so the key is element i and the value
                // element i+1; a repeated name throws from Add.
                result.Add(namesAndValues[i++].ToString(), namesAndValues[i++]);
            }
            return result;
        }

        /// <summary>
        /// Defines delegate signature for EP4 preprocess entity import methods
        /// </summary>
        public delegate DataTable PreprocessEntityImportDelegate(DataTable table);


        /// <summary>
        /// Defines delegate signature for EP4 run entity import methods
        /// </summary>
        public delegate void RunEntityImportDelegate(DataRow row);

        /// <summary>
        /// Performs a generalized import of EP4 entities in an assisted manner
        /// </summary>
        /// <param name="connection">Instance of open connection to EP4 database</param>
        /// <param name="entitySelectQuery">SELECT SQL-query to be used for querying entity table</param>
        /// <param name="entityDisplayName">Display name for entity type processed (used in log message)</param>
        /// <param name="entityNameField">Column name of entity name</param>
        /// <param name="preprocessDelegate">[optional]This delegate is invoked before performing import on query result dataset</param>
        /// <param name="runDelegate">Delegate containing code performing the per-row import</param>
        public static void RunEntityImport(SqlConnection connection, string entitySelectQuery, string entityDisplayName, string entityNameField, PreprocessEntityImportDelegate preprocessDelegate, RunEntityImportDelegate runDelegate)
        {
            DataSet entitySet = new DataSet();
            new SqlDataAdapter(entitySelectQuery, connection).Fill(entitySet);
            int i = 0;
            DataTable processTable;
            if(preprocessDelegate!=null)
            {
                // The preprocessed table may differ in size from the query result, while progress
                // below is still scaled to the original row count.
                processTable = preprocessDelegate(entitySet.Tables[0]);
            }
            else
            {
                processTable = entitySet.Tables[0];
            }
            foreach (DataRow row in processTable.Rows)
            {
                EP4UpgradeForm.Instance.SetProgress(entitySet.Tables[0].Rows.Count, i++);
                try
                {
                    // Each row's failure is logged and skipped, so one bad row never stops the
                    // rest of the import.
                    runDelegate(row);
                }
                catch(System.Exception ex)
                {
                    // Falls back to the field name in angle brackets when the name cannot be read
                    // from the row.
                    object entityName="<"+entityNameField+">";
                    try
                    {
                        entityName = row[entityNameField];
                    }
                    catch
                    {
                        //we tried, don't duplicate the exception
                    }
                    // Placeholders are used out of order: {3} is the full exception text, {2} its
                    // type name.
                    EP4UpgradeForm.Instance.AddMessage(EP4UpgradeForm.MessageType.Error, string.Format("{0} '{1}' was not imported or was imported incompletely because of the following error: {3} ({2})"
                                                        , entityDisplayName, entityName, ex.GetType().ToString(), ex.ToString()));
                }
            }
        }
    }
}

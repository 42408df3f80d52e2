/*
 * Copies EP4 categories into the new database and builds a map from each category's EP4
 * abbreviation to its new category ID. ImportCategories hands the DD_Categories query and the
 * per-row delegate bo to UpgraderHelper.RunEntityImport. For each row, bo reuses an existing
 * category with the same name or inserts a new one. TaskImport later reads CategoryIDMatch, so
 * this import has to run before tasks are imported.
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
using LogicSoftware.Framework.Service.Configuration;
using LogicSoftware.Framework.Common.BusinessEntities;


namespace ZalteRex.DWizard.EP4Upgrade
{
    public static class CategoryImport
    {
        /// <summary>
        /// Declared above categoryIDMatch, which works because the field is read only when the
        /// delegate runs, after all static initializers have finished.
        /// </summary>
        private static UpgraderHelper.RunEntityImportDelegate bo = delegate(DataRow row)
        {
            Dictionary<string, object> hi = new Dictionary<string, object>();
            hi.Add("b_Category_Name_Equal", ServiceUtility.CorrectParameterValue(row["Name"]));
            DataTable dt = CommonOperationsService.Select(EntityClassesConfiguration.Instance["Category"], hi).Tables[0];
            if (dt.Rows.Count > 0)
            {
                // Dictionary.Add throws on a repeated key, so two EP4 categories with the same
                // abbreviation make the delegate throw. The map is never cleared.
                categoryIDMatch.Add(Convert.ToString(row["Abbreviation"]),
                        Convert.ToInt32(dt.Rows[0]["Category_CategoryID"]));
            }
            else
            {
                // Clearing drops the name filter, so the Insert call receives only the insert
                // values.
                hi.Clear();
                hi.Add("CurrentUserID", 1);
                hi.Add("Category_Name", ServiceUtility.CorrectParameterValue(row["Name"]));
                int pti = CommonOperationsService.Insert(EntityClassesConfiguration.Instance["Category"], hi);
                categoryIDMatch.Add(Convert.ToString(row["Abbreviation"]),
                        pti);

            }
        };

        private static Dictionary<string, int> categoryIDMatch = new Dictionary<string, int>();
        public static Dictionary<string, int> CategoryIDMatch
        {
            get
            {
                return CategoryImport.categoryIDMatch;
            }
        }

        /// <summary>
        /// Transfers all categories from EP4 DB to EP DB
        /// </summary>
        /// <param name="ep4DBConnection">EP4 database connection</param>
        public static void ImportCategories(SqlConnection ep4DBConnection)
        {
            UpgraderHelper.RunEntityImport(
                ep4DBConnection,
                @"SELECT * FROM DD_Categories", "Category", "Name", null,
                bo);
        }
    }
}

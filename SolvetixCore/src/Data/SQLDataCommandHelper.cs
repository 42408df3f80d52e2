using System;
using System.Data;

namespace Solvetix.Core.Data
{
	public class SQLDataCommandHelper
	{
		public static System.Data.DataTable ConcatTables(DataTable sourceTable1, DataTable sourceTable2)
		{
			DataTable dtResult = new DataTable();
			//clone table structure from table 1
			foreach (DataColumn dc in sourceTable1.Columns) dtResult.Columns.Add(dc.ColumnName, dc.DataType, dc.Expression);
			//add rows from table 1
			foreach (DataRow dr in sourceTable1.Rows) dtResult.Rows.Add(dr.ItemArray);
			//add rows from table2
			foreach (DataRow dr in sourceTable2.Rows) dtResult.Rows.Add(dr.ItemArray);
		
			return dtResult;
		}

		public static DataTable Clone(DataTable srcTable)
		{
			DataTable dtResult = new DataTable();
			//clone table structure from table 1
			foreach (DataColumn dc in srcTable.Columns) dtResult.Columns.Add(dc.ColumnName, dc.DataType, dc.Expression);
			//add rows from table 1
			foreach (DataRow dr in srcTable.Rows) dtResult.Rows.Add(dr.ItemArray);

			return dtResult;
		}

		public static DataTable AppendTable(ref DataTable table, DataTable extraTable)
		{
			foreach (DataRow row in extraTable.Rows) table.Rows.Add(row.ItemArray);
			return table;
		}

		public static DataTable RemoveRepeatedRecords(ref DataTable table)
		{
			System.Collections.Hashtable hash = new System.Collections.Hashtable();
			//copy rows from unique table into a hashtable
			foreach (DataRow row in table.Rows)
			{
				string rowIdentifier = "";
				foreach (DataColumn col in table.Columns) { string colValue = row[col.ColumnName].ToString(); rowIdentifier += colValue.Length + ":" + colValue; }
				//get list of rows for this identifier
				if (hash.Contains(rowIdentifier)) ((System.Collections.ArrayList)hash[rowIdentifier]).Add(row);
				else
				{
					System.Collections.ArrayList list1 = new System.Collections.ArrayList();
					list1.Add(row);
					hash.Add(rowIdentifier, list1);
				}
			}

			//now for each identifier see how many rows exist and remove all other but one
			foreach (System.Collections.ArrayList list in hash.Values)
				if (list.Count > 1)
				{
					//remove all other  rows
					for (int i = 1; i < list.Count; i++) table.Rows.Remove((DataRow)list[i]); 
				}
			return table;
		}
	}
}

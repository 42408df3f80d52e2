/*
 * Class attribute that names the table a class maps to. It also holds an optional substitution
 * table, which stays an empty string unless the two-argument constructor is used.
 */
using System;

namespace Solvetix.Core.Attributes
{
	[AttributeUsage(AttributeTargets.Class)]
	public class TableMapping : Attribute
	{
		private string _tableName;
		private string _substitutionTable = string.Empty;

		public string TableName
		{
			get {return _tableName;}
		}

		public string SubstitutionTable
		{
			get {return _substitutionTable;}
		}
	
		public TableMapping(string tblName)
		{
			_tableName = tblName;
		}

		public TableMapping(string tableName, string substitutionTable) : this(tableName)
		{
			_substitutionTable = substitutionTable;
		}
	}
}

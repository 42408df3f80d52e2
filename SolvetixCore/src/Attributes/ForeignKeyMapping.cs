/*
 * Property attribute for a column that points into another table, keeping the foreign table name
 * and key alongside the simple mapping it extends.
 */
using System;

namespace Solvetix.Core.Attributes
{
	[AttributeUsage(AttributeTargets.Property)]
	public class ForeignKeyMapping : SimpleFieldMapping
	{
		private string _fkName = string.Empty;
		private string _fkTable = string.Empty;

		public string FKName
		{
			get {return _fkName;}
		}

		public string ForeignTable
		{
			get {return _fkTable;}
		} 
 
	
		public ForeignKeyMapping(string fieldName, string foreignTable, string foreignKey)
			: base(fieldName)
		{
			_fkName = foreignKey;
			_fkTable = foreignTable;
		}

		/// <summary>
		/// With nilValue given, the mapping is nillable and that integer stands for no reference.
		/// </summary>
		public ForeignKeyMapping(string fieldName, string foreignTable, string foreignKey, int nilValue)
			: base(fieldName, nilValue)
		{
			_fkName = foreignKey;
			_fkTable = foreignTable;
		}
	}
}

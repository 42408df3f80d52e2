/*
 * Class attribute that names a related table and the pair of keys, one on this side and one on the
 * foreign side, that join to it. All three values are fixed at construction.
 */
using System;

namespace Solvetix.Core.Attributes
{
	[AttributeUsage(AttributeTargets.Class)]
	public class ReferenceMapping: Attribute
	{
		private string _TableName;

		public string TableName
		{
			get {return _TableName;}
		}

		private string _ThisKey;

		public string ThisKey
		{
			get {return _ThisKey;}
		}

		private string _ForeignKey;

		public string ForeignKey
		{
			get {return _ForeignKey;}
		}


		public ReferenceMapping(string tableName, string thisKey, string foreignKey)
		{
			_TableName = tableName;
			_ThisKey = thisKey;
			_ForeignKey = foreignKey;
		}

	}
}

/*
 * Attribute that ties a property to a named column and records whether that column is the primary
 * key, is read-only, or has a nil value that stands for no data. The values are set only through
 * the constructors or the protected setNillable, so they are fixed once the attribute is built.
 */
using System;

namespace Solvetix.Core.Attributes
{
	[AttributeUsage(AttributeTargets.Property,Inherited=false, AllowMultiple=false)]
	public class FieldMapping : Attribute
	{
		private string _field;
		private bool _isPK;
		private bool _isReadonly;

		public string FieldName
		{
			get {return _field;}
		}

		public bool IsPrimaryKey
		{
			get {return _isPK;}
		}

		public bool IsReadonly
		{
			get {return _isReadonly;}
		}

		private bool _nillable = false;

		private object _nilValue = null;

		public FieldMapping(string strField, bool isPK, bool isReadonly)
			: base()
		{
			_field = strField;
			_isPK = isPK;
			_isReadonly = isReadonly;
		}

		public bool Nillable
		{
			get {return _nillable;}
		}

		public object NilValue
		{
			get {return _nilValue;}
		}
		
		protected void setNillable(bool nillable, object nilValue)
		{
			_nillable = nillable;
			_nilValue = nilValue;
		}

		/// <summary>
		/// A nillable mapping built here is never a primary key or read-only, because it chains to
		/// the first constructor with both flags false.
		/// </summary>
		public FieldMapping(string strField, bool nillable, object nilValue)
			: this(strField, false, false)
		{
			setNillable(nillable, nilValue);
		}
	}
}

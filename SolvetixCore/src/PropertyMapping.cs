using System.Reflection;
using Solvetix.Core.Attributes;
namespace Solvetix.Core
{
    /// <summary>
    /// Maps properties on the client-side ModelLogic-DomainObject to columns in the database.
    /// Also holds information about the imposed constraints on the columns.
    /// </summary>
	public class PropertyMapping
	{
		#region Fields
		private string _propName;
		private string _fieldName;
		private object _value;
		private PropertyInfo _prop;
		private bool _ispk;
		private bool _isreadonly;
		#endregion
		#region Properties
        /// <summary>
        /// Indicates whether this property is the Primary Key of the domain object
        /// </summary>
		public bool IsPK
		{
			get { return _ispk; }
			set { _ispk = value; }
		}
        /// <summary>
        /// Indicates if the fronting database field is read-only
        /// </summary>
		public bool IsReadonly
		{
			get { return _isreadonly; }
			set { _isreadonly = value; }
		}

		public PropertyInfo PropertyInfo
		{
			get {return _prop;}
			set {_prop = value;}
		}
		public object Value		
		{
			set {_value = value;}
			get {return _value;}
		}
		public string PropertyName
		{
			set {_propName = value;}
			get {return _propName;}
		}
		public string FieldName
		{
			set {_fieldName = value;}
			get {return _fieldName;}
		}

        bool _nillable = false;
        object _nilValue = null;
        #endregion
        #region Construction
        /// <summary>
        /// Nillable and NilValue keep their defaults of false and null with this constructor.
        /// </summary>
        public PropertyMapping(string propName, string fieldName, PropertyInfo propInfo, bool IsPrimary, bool isRead)
		{
			_propName = propName;
			_fieldName = fieldName;
			_prop = propInfo;
			_ispk = IsPrimary;
			_isreadonly = isRead;
		}
        /// <summary>
        /// Gets a value indicating whether the storage table allows null-value in this field
        /// </summary>
        public bool Nillable
        {
            get { return _nillable; }
        }
        /// <summary>
        /// Gets the value that will be supplied to queries if the client-side value for the associated fiels is null.
        /// </summary>
        public object NilValue
        {
            get { return _nilValue; }
        }
        /// <summary>
        /// Copies the key, read-only and null-handling settings from the FieldMapping attribute;
        /// the property name is taken from reflection.
        /// </summary>
        public PropertyMapping(FieldMapping field, PropertyInfo propInfo)
        {
            _prop = propInfo;
            _fieldName = field.FieldName;
            _propName = _prop.Name;
            _ispk = field.IsPrimaryKey;
            _isreadonly = field.IsReadonly;
            // For a nillable field, NilValue is assigned to the property when the column holds
            // DBNull.
            _nillable = field.Nillable;
            _nilValue = field.NilValue;

        }
        #endregion
	}
}

/*
 * Holds one custom field definition, mapped to an MD_Fields row through the attributes on its
 * properties. It implements IDomainObject as a standalone object: no holder, parent or children,
 * MDEntityID is 0, and its own custom-field accessors throw. The table a field belongs to comes
 * from the static OnGetTableName event, which needs a subscriber before GetTableName is called.
 */
using System;
using System.Collections;
using Solvetix.Core.Attributes;
using Solvetix.Core.Interfaces;

namespace Solvetix.Core.Metadata
{
	/// <summary>
	/// A custom field: a column FieldName added at run time to TableName for the entities whose
	/// MDEntityID is EntityID.
	/// </summary>
	[TableMapping("MD_Fields")]
	public class FieldDesc : PersistentObjectBase, IDomainObject
	{
		public delegate string GetTableNameHandler(int entityID);

		/// <summary>
		/// Names the table that holds the custom fields of an entity ID.
		/// </summary>
		public static event GetTableNameHandler OnGetTableName;

		private int _fieldID;
		private int _entityID;
		private string _fieldName = string.Empty;
		private string _tableName = string.Empty;
		/// <summary>
		/// A new definition is Text until DataType is set.
		/// </summary>
		private DataTypeEnum _dataType = DataTypeEnum.Text;
		private string _displayName = string.Empty;
		private string _defaultValue = string.Empty;
		private InnerObjectStatusEnum _objectStatus;

		/// <summary>
		/// Throws MDServiceException when nothing has subscribed; with several subscribers the
		/// multicast call returns the last handler's result.
		/// </summary>
		internal static string GetTableName(int entityID)
		{
			if (OnGetTableName == null)
				throw new MDServiceException("No table is known for entity " + entityID);
			return OnGetTableName(entityID);
		}

		[PrimaryKeyMapping("FieldID")]
		public int FieldID { get { return _fieldID; } set { _fieldID = value; } }
		[SimpleFieldMapping("EntityID")]
		public int EntityID { get { return _entityID; } set { _entityID = value; } }
		[SimpleFieldMapping("FieldName")]
		public string FieldName { get { return _fieldName; } set { _fieldName = value; } }
		[SimpleFieldMapping("TableName")]
		public string TableName { get { return _tableName; } set { _tableName = value; } }
		[SimpleFieldMapping("DataType")]
		public DataTypeEnum DataType { get { return _dataType; } set { _dataType = value; } }
		[SimpleFieldMapping("DisplayName")]
		public string DisplayName { get { return _displayName; } set { _displayName = value; } }
		[SimpleFieldMapping("DefaultValue")]
		public string DefaultValue { get { return _defaultValue; } set { _defaultValue = value; } }

		#region IDomainObject
		/// <summary>
		/// The setter goes through Convert.ToInt32, so a boxed long or a string such as "42" yields
		/// 42, and null yields 0.
		/// </summary>
		public object ID { get { return _fieldID; } set { _fieldID = Convert.ToInt32(value); } }
		public IDomainObjectList GetHolder() { return null; }
		public bool HasChildrenOfType(Type objectType) { return false; }
		public InnerObjectStatusEnum ObjectStatus { get { return _objectStatus; } set { _objectStatus = value; } }
		public IDomainObject Parent { get { return null; } set { } }
		public Type ParentType { get { return null; } }
		/// <summary>
		/// Builds a new empty read-only list on each call, so callers can never add child types to
		/// it.
		/// </summary>
		public IList SupportedChildrenTypes { get { return ArrayList.ReadOnly(new ArrayList()); } }
		public int MDEntityID { get { return 0; } }
		public object GetMDProperty(string fieldName) { throw new MDServiceException("Field descriptions have no custom fields"); }
		public void SetMDProperty(string fieldName, object propertyValue) { throw new MDServiceException("Field descriptions have no custom fields"); }
		#endregion
	}
}

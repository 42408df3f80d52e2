using System;
using System.Collections;
using System.Data;
using Solvetix.Core.Criteria;
using Solvetix.Core.Interfaces;
using Solvetix.Core.Mapping;

namespace Solvetix.Core.Metadata
{
	/// <summary>
	/// Custom field definitions (MD_Fields) through the DACFieldDesc mapper; the lists of each
	/// entity are cached until a definition changes or ResetFieldCache is called.
	/// </summary>
	public static class MDService
	{
		private static Hashtable _tables = new Hashtable();
		private static Hashtable _lists = new Hashtable();

		public static DACFieldDesc Mapper
		{
			get { return (DACFieldDesc)MapperRegistry.GetMapper(typeof(FieldDesc)); }
		}

		/// <summary>
		/// The MD_Fields rows of an entity.
		/// </summary>
		public static DataTable RequestFieldsList(int entityID)
		{
			lock (_tables)
			{
				DataTable dt = (DataTable)_tables[entityID];
				if (dt == null)
				{
					dt = Mapper.RequestFilteredList("EntityID=?", new object[] { entityID });
					_tables[entityID] = dt;
				}
				return dt;
			}
		}

		/// <summary>
		/// The FieldDesc objects of an entity.
		/// </summary>
		public static BaseEntityCollection GetFieldsList(int entityID)
		{
			lock (_tables)
			{
				BaseEntityCollection list = (BaseEntityCollection)_lists[entityID];
				if (list == null)
				{
					list = (BaseEntityCollection)Mapper.GetObjectListFormDT(RequestFieldsList(entityID));
					_lists[entityID] = list;
				}
				return list;
			}
		}

		public static void ResetFieldCache()
		{
			lock (_tables)
			{
				_tables.Clear();
				_lists.Clear();
			}
		}

		/// <summary>
		/// Adds a custom field shown as displayName. Its column gets a generated name, since the
		/// text typed by a user can't go into ALTER TABLE.
		/// </summary>
		public static FieldDesc AddNew(int entityID, string displayName, DataTypeEnum dataType)
		{
			DACFieldDesc mapper = Mapper;
			FieldDesc fd = (FieldDesc)mapper.CreateDetachedObject();
			fd.EntityID = entityID;
			fd.TableName = FieldDesc.GetTableName(entityID);
			fd.FieldName = "CF_" + Guid.NewGuid().ToString("N");
			fd.DataType = dataType;
			fd.DisplayName = displayName;
			try
			{
				mapper.AddField(fd);
			}
			catch (Exception ex)
			{
				throw new MDServiceException(ex.Message);
			}
			IDomainObject obj = fd;
			mapper.Insert(ref obj);
			ResetFieldCache();
			return fd;
		}

		public static FieldDesc Update(int fieldID, string displayName)
		{
			FieldDesc fd = (FieldDesc)Mapper.Find(fieldID);
			fd.DisplayName = displayName;
			IDomainObject obj = fd;
			Mapper.Update(ref obj);
			ResetFieldCache();
			return fd;
		}

		public static void Delete(int fieldID)
		{
			DACFieldDesc mapper = Mapper;
			FieldDesc fd = (FieldDesc)mapper.Find(fieldID);
			try
			{
				mapper.DeleteField(fd);
			}
			catch (Exception ex)
			{
				throw new MDServiceException(ex.Message);
			}
			IDomainObject obj = fd;
			mapper.Delete(ref obj);
			ResetFieldCache();
		}
	}
}

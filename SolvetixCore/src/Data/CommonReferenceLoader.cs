/*
 * Loads every row of the referenced type's table whose key column equals this object's ID. It maps
 * each row to an object with the referenced type's mapper and caches the list on the owning object
 * under the reference name.
 */
using System.Data;

using Solvetix.Core.Interfaces;
using Solvetix.Core.Mapping;

namespace Solvetix.Core.Data
{
	public class CommonReferenceLoader : ILoaderStrategy
	{
		public IDomainObjectList LoadReference(ref PersistentObjectBase thisObject, ReferenceDescription descriptor)
		{
			IDomainObject obj = thisObject as IDomainObject;

			//see if object is cached
			IDomainObjectList list = thisObject.Cache[descriptor.Name] as IDomainObjectList;
			// A cached list is returned as it is, so repeated calls for the same reference do not
			// query again.
			if (list != null) return list;
	
			//get mapper and use it to get property fields
			PropertyMappingCollection mappings = MapperHelper.GetPropertyMapping(ref obj);
	
			//get foreign table name
			string tableName = Solvetix.Core.Mapping.MapperRegistry.GetMapper(descriptor.ReferenceType).TableName;
			// If no foreign key is given, the owner's primary key column name is used. For
			// example, table Orders with owner PK CustomerID gives SELECT * FROM Orders WHERE
			// Orders.CustomerID=?
			string commStr = "SELECT * FROM " + tableName + " WHERE " + tableName +
				"." + (descriptor.ForeignKey == string.Empty?Solvetix.Core.Mapping.MapperRegistry.GetMapper(obj.GetType()).PKName:descriptor.ForeignKey) + "=?";
			
			// The owner's ID fills the single placeholder.
			IDbCommand cmd = Configuration.Provider.GetGenericCommand(commStr, new object[]{obj.ID});

			DataSet ds = Configuration.Provider.ExecuteDataset(cmd);
			MapperBase rMapper = Solvetix.Core.Mapping.MapperRegistry.GetMapper(descriptor.ReferenceType);
			list = rMapper.CreateCollection();

			foreach (DataRow row in ds.Tables[0].Rows) 
			{
				IDomainObject refObject = (IDomainObject)rMapper.CreateObject(row);
				list.Add(refObject);
			}

			// Caching here makes the next call for this name return at the early check.
			thisObject.Cache.Add(descriptor.Name, list);
			return list;
		}
	}
}

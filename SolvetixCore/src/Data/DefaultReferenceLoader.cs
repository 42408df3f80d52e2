/*
 * Loads a reference by joining the reference table to the owner's table on the column mapped to
 * ThisPropertyName, then filtering on the foreign key value that the descriptor supplies. Each row
 * becomes an object of the referenced type, and the list is cached on the owner under the
 * reference name.
 */
using System.Data;

using Solvetix.Core.Interfaces;
using Solvetix.Core.Mapping;

namespace Solvetix.Core.Data
{
	public class DefaultReferenceLoader : ILoaderStrategy
	{
		public IDomainObjectList LoadReference(ref PersistentObjectBase thisObject, ReferenceDescription descriptor)
		{
			IDomainObject obj = thisObject as IDomainObject;

			//see if object is cached
			Solvetix.Core.Interfaces.IDomainObjectList list = thisObject.Cache[descriptor.Name] as Solvetix.Core.Interfaces.IDomainObjectList;
			if (list != null) return list;
	
			//get mapper and use it to get property fields
			PropertyMappingCollection mappings = MapperHelper.GetPropertyMapping(ref obj);
	
			// For reference table Orders, owner table Customers, property column ID and foreign
			// key CustId, this gives SELECT * FROM Orders INNER JOIN Customers ON
			// Customers.ID=Orders.CustId WHERE Orders.CustId=?
			string commStr = "SELECT * FROM " + descriptor.TableName + 
				" INNER JOIN " +
				thisObject.MyMapper.TableName + 
				" ON " + 
				thisObject.MyMapper.TableName +
				"." +  
				mappings.GetEntryByPropertyName(descriptor.ThisPropertyName).FieldName +
				"=" + 
				descriptor.TableName + 
				"." + 
				descriptor.ForeignKey +
				" WHERE " + 
				descriptor.TableName + 
				"." + 
				descriptor.ForeignKey + 
				"=?"; 

			// ForeignKeyValue calls the descriptor's GetForeignKey delegate, so that delegate must
			// be assigned before loading.
			IDbCommand cmd = Configuration.Provider.GetGenericCommand(commStr, new object[]{descriptor.ForeignKeyValue});

			DataSet ds = Configuration.Provider.ExecuteDataset(cmd);
			MapperBase rMapper = MapperRegistry.GetMapper(descriptor.ReferenceType);
			list = rMapper.CreateCollection();

			foreach (DataRow row in ds.Tables[0].Rows) 
			{
				IDomainObject refObject = (IDomainObject)rMapper.CreateObject(row);
				list.Add(refObject);
			}

			thisObject.Cache.Add(descriptor.Name, list);
			return list;
		}
	}
}

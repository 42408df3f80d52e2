/*
 * Loads filtered rows from a mapper's table and turns them into entity objects. GetFilteredList
 * calls RequestFilteredList, which runs a SELECT over TableName through Provider and keeps the
 * first result table. Each row is then mapped by GetObjectFromDR and added to a collection from
 * CreateCollection.
 */
using System.Data;

using Solvetix.Core;
using Solvetix.Core.Metadata;
using Solvetix.Core.Interfaces;
using Solvetix.Core.Criteria;

namespace Solvetix.Core.Mapping
{
	public abstract class SimpleDAC : MapperBase
	{
		public SimpleDAC()
		{
		}

		public override string PersistentCollectionType
		{
			get { return typeof(BaseEntityCollection).FullName; }
		}

		///<summary>
		///Creates a list of the requested objects from the storage.
		///</summary>
		public DataTable RequestFilteredList(string whereString, object[] parameters)
		{
			// The caller's whereString is appended after WHERE, so it must be a valid condition on
			// TableName's columns; parameters are passed to the provider together with the command
			// text.
			IDbCommand sqlCmd = Provider.GetGenericCommand("SELECT * FROM " + TableName + " WHERE " + whereString, parameters);

			// Only the first table of the returned dataset is used.
			return Provider.ExecuteDataset(sqlCmd).Tables[0];
		}

		///<summary>
		///Creates a collection of the requested objects.
		///</summary>
		public BaseEntityCollection GetFilteredList(string whereString, object[] parameters)
		{
			// The cast requires CreateCollection to yield a BaseEntityCollection.
			BaseEntityCollection eCol = (BaseEntityCollection)CreateCollection();
			IDomainObject obj;

			DataTable table = RequestFilteredList(whereString, parameters);

			// A result table with no rows yields an empty collection.
			foreach (DataRow row in table.Rows)
			{
				obj = GetObjectFromDR(row);
				eCol.Add(obj);
			}

			return eCol;
		}


	}
}

using System;
using System.Data;

using Solvetix.Core.Interfaces;
using Solvetix.Core.Mapping;

namespace Solvetix.Core.Data
{
	public class DataCommandLoader : ILoaderStrategy
	{
		public IDomainObjectList LoadReference(ref PersistentObjectBase thisObject, ReferenceDescription descriptor)
		{
			IDomainObject obj = thisObject as IDomainObject;

			//see if object is cached
			IDomainObjectList list = thisObject.Cache[descriptor.Name] as IDomainObjectList;	
			
			System.Diagnostics.Trace.WriteLine("Loading " + descriptor.Name + " for object " + thisObject.GetType().FullName);
			
			if (list != null) return list;
            
			//create instance of command
			System.Type tp = Type.GetType(descriptor.DataCommandName, true, true);		
			SQLDataCommand sqlCmd = Activator.CreateInstance(tp) as SQLDataCommand;
            
			object[] cmdParams = null;
			
			//obtain parameters through the method named by the descriptor
			cmdParams = (object[])descriptor.GetGetParametersMethod(thisObject).Invoke(thisObject, null);
	
			SQLDataCommand cmd = sqlCmd as SQLDataCommand;
			cmd.Params = cmdParams;
			cmd.Execute();

			//cast return object as a DataSet, since that is what the 
			//mapping stuff needs to work
			DataSet ds = cmd.Output as DataSet;

			MapperBase tMapper = Solvetix.Core.Mapping.MapperRegistry.GetMapper(descriptor.ReferenceType);
			list = tMapper.CreateCollection();

			//Hydrate each instance returned
			foreach (DataRow row in ds.Tables[0].Rows) 
			{
				IDomainObject refObject = (IDomainObject)tMapper.CreateObject(row);
				refObject.Parent = (IDomainObject)thisObject;
				list.Add(refObject);
			}

			thisObject.Cache.Add(descriptor.Name, list);
			return list;
		}
	}
}

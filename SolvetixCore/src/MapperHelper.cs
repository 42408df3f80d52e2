using System;
using System.Data;
using System.Collections;
using System.Reflection;
using Solvetix.Core.Attributes;
using Solvetix.Core.Interfaces;

namespace Solvetix.Core
{
    public class MapperHelper
    {
        /// <summary>
        /// Each type's mapping is built once and cached, keyed by the runtime type.
        /// </summary>
        static Hashtable mappingHash = Hashtable.Synchronized(new Hashtable());
        public static PropertyMappingCollection GetPropertyMapping(ref IDomainObject persistentObject)
        {
            object o = persistentObject;
            PropertyMappingCollection rslt = mappingHash[o.GetType()] as PropertyMappingCollection;

            if (rslt == null)
            {
                // Throws IndexOutOfRangeException for a type that lacks the TableMapping
                // attribute.
                TableMapping table = (TableMapping)o.GetType().GetCustomAttributes(typeof(TableMapping), true)[0];
                rslt = new PropertyMappingCollection(table.TableName);
                PropertyInfo[] properties = o.GetType().GetProperties();
                FieldMapping field;
                object[] attributes;
                // The cache check happens outside the lock, so two threads can both build a
                // mapping; the one stored last is kept.
                lock (typeof(MapperHelper))
                {

                    foreach (PropertyInfo property in properties)
                    {
                        attributes = property.GetCustomAttributes(typeof(FieldMapping), true);
                        if (attributes.Length > 0)
                        {
                            field = (FieldMapping)attributes[0];
                            #region Constructing column object
                            // Only the first FieldMapping attribute of each property is used;
                            // properties without one are not mapped.
                            rslt.Add(new PropertyMapping(field, property));
                            #endregion
                        }
                    }
                    mappingHash[o.GetType()] = rslt;
                }
            }
            return rslt;
        }

        /// <summary>
        /// Return the instantiated object
        /// The object needs to confirm
        /// to the IPersistedObject interface 
        /// in order for the method to succeed.
        /// </summary>
        public static object CreatePersistedObjectInstance(string persistedType)
        {
            // The first entity assembly that contains the type wins. A TypeLoadException moves on
            // to the next assembly; other exceptions pass through to the caller.
            foreach (Assembly ass in Configuration.EntityAssemblies)
            {
                try
                {
                    object o
                        =
                        AppDomain.CurrentDomain.CreateInstanceAndUnwrap(
                        ass.FullName,
                        persistedType
                        );

                    return o;
                }
                catch (TypeLoadException)// Loading of the given persisted type from the given assembly failed, just try again with the next one
                {
                }
            }
            // The core's own types (the metadata lists) are found whether or not the configuration names the core.
            Type own = typeof(MapperHelper).Assembly.GetType(persistedType);
            if (own != null)
                return Activator.CreateInstance(own);
            throw new TypeLoadException("The type '" + persistedType + "' can not be loaded from entity assemblies");
        }

        public static void AssignPropertyValuesFromDR(DataRow dr, ref object perstObj)
        {
            DataRowVersion drv = DataRowVersion.Default;
            // Values of Deleted rows can only be read from the Original version.
            if (dr.RowState == DataRowState.Deleted)
                drv = DataRowVersion.Original;

            IDomainObject domainObj = (IDomainObject)perstObj;
            PropertyMappingCollection attribs = GetPropertyMapping(ref domainObj);
            MethodInfo set;
            lock (typeof(MapperHelper))
            {
                
            foreach (PropertyMapping c in attribs)
            {
                if (dr[c.FieldName, drv].GetType() != typeof(System.DBNull))
                {
                    // Enums arrive either as names, which are parsed as strings, or as boxed integral
                    // values of any width. Non-integral column types are rejected.
                    if (c.PropertyInfo.PropertyType.IsSubclassOf(typeof(Enum)))
                    {
                        set = c.PropertyInfo.GetSetMethod();
                        try
                        {
                            if (dr[c.FieldName, drv].GetType() == typeof(string))
                                set.Invoke(perstObj, BindingFlags.Default, null, new object[] { Enum.Parse(c.PropertyInfo.PropertyType, (string)dr[c.FieldName, drv]) }, null);
                            else
                                set.Invoke(perstObj, new object[] { Enum.ToObject(c.PropertyInfo.PropertyType, dr[c.FieldName, drv]) });
                        }
                        catch (Exception e) { throw e; }
                    }
                    else
                        c.PropertyInfo.SetValue(perstObj, dr[c.FieldName, drv], null);
                }
                else
                {
                    try
                    {
                        // A non-nillable decimal column holding DBNull is stored as the smallest
                        // decimal, with all 96 bits set and negative, and an int as
                        // Int32.MinValue; these act as null markers.
                        if (c.PropertyInfo.PropertyType == typeof(decimal))
                            c.PropertyInfo.SetValue(perstObj, (c.Nillable) ? c.NilValue : new decimal(~0, ~0, ~0, true, 0), null);// In order to work with nillable decimals the decimal has to be set to the minimum
                        else if (c.PropertyInfo.PropertyType == typeof(int))
                            c.PropertyInfo.SetValue(perstObj, (c.Nillable) ? c.NilValue : Int32.MinValue, null);
                        else
                            c.PropertyInfo.SetValue(perstObj, (c.Nillable) ? c.NilValue : null, null);
                    }
                    catch (Exception e) { throw e; }
                }
            }
            }
        }

        /// <summary>
        /// Copies every mapped property by name. GetEntryByPropertyName returns null when the
        /// destination lacks a property, and the call then throws.
        /// </summary>
        public static void AssignPropertyValuesFromInstance(IDomainObject srcObj, ref IDomainObject destObj)
        {
            if (destObj == null)
                throw new NullReferenceException("Destination object cannot be null");

            PropertyMappingCollection src = GetPropertyMapping(ref srcObj);
            PropertyMappingCollection dest = GetPropertyMapping(ref destObj);
            lock (typeof(MapperHelper))
            {

            
            foreach (PropertyMapping map in src)
                dest.GetEntryByPropertyName(map.PropertyName).PropertyInfo.SetValue(destObj, map.PropertyInfo.GetValue(srcObj, null), null);
            }
        }

        /// <summary>
        /// Creates a DataRow instance and populates fields with values from an DomainObject entity.
        /// </summary>
        /// <param name="createFrom">The DomainObject from which the property-values are taken.</param>
        /// <param name="createIn">The DataTable which the DataRow must be a member of</param>
        /// <returns>The DataRow if successful, null otherwise</returns>
        public static DataRow CreateDataRow(IDomainObject createFrom, DataTable createIn)
        {
            // Values are placed in the table's column order; columns without a mapping get DBNull.
            // The row is added to createIn.
            DataRow rslt = null;
            ArrayList vals = new ArrayList();
            PropertyMappingCollection pm = GetPropertyMapping(ref createFrom);
            object[] valArray = null;
            // Iterate over the columns in the target table
            for (int i=0;i<createIn.Columns.Count;i++)
            {
                DataColumn col = createIn.Columns[i];
                PropertyMapping map =pm.GetEntryByFieldName(col.ColumnName);
                if (map != null)
                {
                    object o = map.PropertyInfo.GetValue(createFrom, null);
                    vals.Add(o);
                }
                else
                    vals.Add(DBNull.Value);
                
            }

            // Add the row to DatatTable createIn
            valArray = new object[vals.Count];
            vals.CopyTo(valArray);
            rslt = createIn.Rows.Add(valArray);
			
            return rslt;
        }
    }
}

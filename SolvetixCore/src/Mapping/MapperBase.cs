/*
 * Defines a mapper base class that turns rows from an IDataProvider into domain objects and back,
 * plus the event arguments it passes along while an object-card command is built. Reads go through
 * the provider (Find, GetList, Reread), and each row becomes an object in CreateObject(DataRow),
 * which reuses instances from the identity map where it can. Writes (Insert, Update, Delete) run
 * provider commands, re-register the object in the identity map, flush cached reference lists
 * through MapperRegistry and raise DataSourceContentsChanged unless LockEvents is set. The
 * constructor registers the mapper in MapperRegistry, so the abstract name properties are read
 * before a derived constructor body runs.
 */
using System;
using System.Collections;
using System.Data;
using System.Reflection;

using Solvetix.Core.Data;
using Solvetix.Core.Interfaces;

namespace Solvetix.Core.Mapping
{
    /// <summary>
    /// Carries the command text and parameters produced for one property mapping during object-card
    /// command creation; CommandText and Parameters have setters, so a handler can replace them.
    /// </summary>
    public class ObjectCardCommandCreatedEventArgs : EventArgs
    {
        #region Fields
        private string _CommandText;
        private object[] _Parameters;
        private PropertyMapping _Source;
        #endregion 
           #region Properties
        public string CommandText
        {
            get { return _CommandText; }
            set { _CommandText = value; }
        }
        public object[] Parameters
        {
            get { return _Parameters; }
            set { _Parameters = value; }
        }
        public PropertyMapping Source
        {
            get { return _Source; }
        }
        #endregion
        #region Constructor
        /// <summary>
        /// A null paramList leaves Parameters as an empty array instead of null.
        /// </summary>
        public ObjectCardCommandCreatedEventArgs(PropertyMapping source, string commandText, object[] paramList)
        {
            _CommandText = string.Empty;
            _Parameters = new object[] { };
            _Source = null;
            _Source = source;
            _CommandText = commandText;
            if (paramList != null) _Parameters = paramList;
        }
        #endregion
    }
    /// <summary>
    /// Defines the core workflow implementation of data-mapping.
    /// Descendant classes must override properties and methods regarding the implementation details!
    /// </summary>
    /// <remarks>
    /// Derive from this in order to implement domain, storage and persistence specific mappings.
    /// </remarks>
    public abstract class MapperBase
    {
        #region Constants
        /// <summary>
        /// {0} is the table, {1} the key column and {2} the value; Reread passes "?" for {2} so the
        /// id travels as a command parameter.
        /// </summary>
        protected const string ctextSelectSingleObject = "SELECT * FROM {0} WHERE {1}={2}";
        #endregion
        #region Types
        public enum SaveResultEnum
        {
            Insert = 0,
            Update = 1,
            Failure = 2
        }
        #endregion Types
        #region Fields
        /// <summary>
        /// Type lookups cached by DomainObjectType, DomainCollectionType and ParentObjectType; a
        /// null lookup result is not cached, so the search repeats on the next read.
        /// </summary>
        Type _domainObjectType, _parentObjectType, _domainCollectionType;
        /// <summary>
        /// Identity map this mapper reads and writes; the constructor falls back to
        /// IdentityMap.GlobalMap when none is given.
        /// </summary>
        IdentityMap _idmap;
        IDataProvider _provider;
        #endregion
        #region Properties
        public abstract string TableName
        {
            get;
        }
        /// <summary>
        /// Full type name, used to instantiate objects through MapperHelper and to find the runtime
        /// type in DomainObjectType.
        /// </summary>
        public abstract string PersistentType
        {
            get;
        }
        public abstract string PersistentCollectionType
        {
            get;
        }
        /// <summary>
        /// Key column name; an empty string makes CreateObject(DataRow) skip the identity-map
        /// lookup.
        /// </summary>
        public abstract string PKName
        {
            get;
        }
        public IdentityMap Map
        {
            get { return _idmap; }
        }
        /// <summary>
        /// The instance comes from the configured entity assemblies or this assembly; a type that
        /// is not an IDomainObjectList makes the cast throw InvalidCastException.
        /// </summary>
        public virtual IDomainObjectList CreateCollection()
        {
            object obj = MapperHelper.CreatePersistedObjectInstance(PersistentCollectionType);
            return (IDomainObjectList)obj;
        }
        private void DumpIdentityMap()
        {
        }
        /// <summary>
        /// Overridable hook shared by CreateObject(DataRow) and Reread, so a derived mapper can
        /// change how row values reach properties.
        /// </summary>
        protected virtual void AssignPropertyValuesFromDR(DataRow dr, ref object obj)
        {
            MapperHelper.AssignPropertyValuesFromDR(dr, ref obj);
        }
        /// <summary>
        /// Deleted rows are read through their Original version, because a deleted DataRow throws
        /// when its current values are accessed.
        /// </summary>
        public virtual IDomainObject CreateObject(DataRow dr)
        {
            DataRowVersion drv = DataRowVersion.Default;

            if (dr.RowState == DataRowState.Deleted)
                drv = DataRowVersion.Original;

            // A cached instance is returned only when PKName is set, the map holds that key for
            // DomainObjectType and the identity map is enabled in Configuration.
            if (PKName!=string.Empty && _idmap.Items.Contains(dr[PKName, drv], DomainObjectType) && Configuration.EnableIdentityMap)
                return _idmap.Items[dr[PKName, drv], DomainObjectType].EntryObject; // If the object is cached then return a cached instance
            else
            {
                // CreateObject() already registers the new instance; its status is Loading while
                // the row values are copied in and Loaded afterwards.
                IDomainObject domainObj = CreateObject();
                object obj = domainObj;
                domainObj.ObjectStatus = InnerObjectStatusEnum.Loading;
                try
                {
                    AssignPropertyValuesFromDR(dr, ref obj);
                }
                catch (Exception e)
                {
                    throw e;
                }
                domainObj.ObjectStatus = InnerObjectStatusEnum.Loaded;

                // Now we can be sure the object is created
                return _idmap.Items[MapEntryCollection.GetKey(ref domainObj)].EntryObject;
            }
        }
        /// <summary>
        /// Creates an object of the persistent type
        /// </summary>
        /// <returns>the object registered in the identity-map</returns>
        public virtual IDomainObject CreateObject()
        {
            #region Constructing instance of the specific type

            // Registers the new instance under the key computed from it and returns whatever the
            // map then holds under that key.
            IDomainObject obj = (IDomainObject)MapperHelper.CreatePersistedObjectInstance(PersistentType);

            // Register the object in the identity-map
            MapEntry me = new MapEntry(ref obj, MapEntryCollection.GetKey(ref obj));
            _idmap.Items.Add(ref me);
            #endregion

            return _idmap.Items[MapEntryCollection.GetKey(ref obj)].EntryObject;
        }

        public IDomainObject CreateDetachedObject()
        {
            #region Constructing instance of the specific type

            // Detached instances stay out of the identity map, so they serve as throwaway
            // templates for ParentObjectType, GetObjectCard and descriptive Find.
            IDomainObject obj = (IDomainObject)MapperHelper.CreatePersistedObjectInstance(PersistentType);
            // Don't register detached objects

            #endregion

            return obj;
        }

        /// <summary>
        /// Gets the Type of the collection that contains object of the persistent type
        /// </summary>
        public virtual Type DomainCollectionType
        {
            get
            {
                if (_domainCollectionType != null) return _domainCollectionType;

                // Searches every assembly loaded in the AppDomain, not only the entity assemblies,
                // and keeps the first match; if the type's assembly is not yet loaded the result
                // is null.
                Assembly[] assemblies = AppDomain.CurrentDomain.GetAssemblies();
                foreach (Assembly ass in assemblies)
                {
                    Type t = ass.GetType(PersistentCollectionType);
                    if (t != null)
                    {
                        _domainCollectionType = t;
                        assemblies = null;
                        return _domainCollectionType;
                    }
                }
                return null;
            }
        }
        /// <summary>
        /// Get the Type of the domain object accessed via this mapper
        /// </summary>
        public virtual Type DomainObjectType
        {
            get
            {
                if (_domainObjectType != null) return _domainObjectType;

                // Same search as DomainCollectionType, for PersistentType;
                // MapperRegistry.RegisterMapper needs this to be non-null when the constructor
                // runs.
                Assembly[] assemblies = AppDomain.CurrentDomain.GetAssemblies();
                foreach (Assembly ass in assemblies)
                {
                    Type t = ass.GetType(PersistentType);
                    if (t != null)
                    {
                        _domainObjectType = t;
                        assemblies = null;
                        return _domainObjectType;
                    }
                }
                return null;
            }
        }
        /// <summary>
        /// Get the dynamic type of the parent object (if the object in question is a child)
        /// </summary>
        public Type ParentObjectType
        {
            get
            {
                if (_parentObjectType != null) return _parentObjectType;
                else
                {
                    // A detached instance is created only to read its ParentType.
                    IDomainObject drummyObject = CreateDetachedObject();
                    _parentObjectType = drummyObject.ParentType;
                    drummyObject = null;
                    return _parentObjectType;
                }
            }
        }
        protected IDataProvider Provider { get { return _provider; } set { _provider = value; } }
        #endregion
        #region Methods
        public virtual IDomainObjectList GetList()
        {
            return GetList(DomainCollectionType);
        }

        /// <summary>
        /// Runs the provider's list command for TableName and converts the first result table.
        /// </summary>
        public virtual IDomainObjectList GetList(Type objectType)
        {

            DataSet _content;
            IDbCommand comm = Provider.GetSelectListCommand(TableName);
            _content = Provider.ExecuteDataset(comm);
            return GetObjectListFormDT(_content.Tables[0]);
        }
        /// <summary>
        /// Produces one list entry per row, in row order, through GetObjectFromDR so already-mapped
        /// instances are reused.
        /// </summary>
        public IDomainObjectList GetObjectListFormDT(DataTable dt)
        {
            IDomainObjectList obList = CreateCollection();
            foreach (DataRow dr in dt.Rows)
                obList.Add(GetObjectFromDR(dr));
            return obList;
        }
        public IDomainObject GetObjectFromDR(DataRow dr)
        {
            IDomainObject obj;
            // The key is read from the row's default version, which a deleted row does not allow.
            object id = dr[PKName];
            // Reads the _domainObjectType field directly; it is filled when the constructor's
            // registration reads DomainObjectType.
            if (_idmap.Items.Contains(id, _domainObjectType))
            {
                obj = _idmap.Items[id, _domainObjectType].EntryObject;
                obj.ObjectStatus = InnerObjectStatusEnum.Loaded;
            }
            else
                obj = CreateObject(dr);
            return obj;
        }

        public virtual IDomainObject Find(object id, Type objectType)
        {
            DataSet _content;
            IDbCommand comm;


            #region Check identity-map for instances matching for the given ID
            // A cached instance is returned without a database round trip and is marked Loaded.
            if (_idmap.Items.Contains(id, objectType))
            {
                IDomainObject obj = _idmap.Items[id, objectType].EntryObject;
                obj.ObjectStatus = InnerObjectStatusEnum.Loaded;
                return obj;
            }
            #endregion

            comm = Provider.GetSelectCommand(id, TableName, PKName);

            _content = Provider.ExecuteDataset(comm);

            // Exactly one row produces an object; zero or several rows both end in
            // ObjectNotFoundException.
            if (_content.Tables[0].Rows.Count == 1)
            {
                IDomainObject obj = CreateObject(_content.Tables[0].Rows[0]);
                return obj;
            }
            else
                throw new ObjectNotFoundException(objectType, id, this);
        }
        public virtual IDomainObject Find(object id)
        {
            return Find(id, DomainObjectType);
        }
        public virtual IDomainObject Find(Type objectType, params PropertyDescriptionEntry[] description)
        {
            // First looks in the identity map for instances of exactly objectType (subclasses are
            // skipped), then falls back to a parameterised query on the backend.
            ArrayList imMatches = new ArrayList();
            bool isMatch = true;

            #region Search for matching objects in the context of this mapper's identity-map
            // Enumeration holds the map's SyncRoot so the entries cannot change while they are
            // compared.
            lock (_idmap.Items.SyncRoot)
            {

                foreach (MapEntry mEntry in _idmap.Items)
                {
                    IDomainObject en = (IDomainObject)mEntry.EntryObject;

                    if (en.GetType()!=objectType) // Not this kind of object
                        continue;

                    PropertyMappingCollection pmap = MapperHelper.GetPropertyMapping(ref en);

                    foreach (PropertyDescriptionEntry pdEntry in description)
                    {
                        PropertyMapping pentry = pmap.GetEntryByPropertyName(pdEntry.PropertyName);
                        if (pentry != null)
                        {
                            object v = pentry.PropertyInfo.GetValue(en, null);
                            // == on two object values compares references, so equal boxed values
                            // held in separate boxes count as different.
                            if (pdEntry.Value == v)
                                continue;
                            else
                            {
                                isMatch = false;
                                break; // not a match on this description entry
                            }
                        }
                        if (isMatch)
                            imMatches.Add((IDomainObject)mEntry.EntryObject);
                        else
                            isMatch = true; // the following filters may or may not match
                    }
                }
            }
            #endregion

            // In case we found any objects matching the description entry, return them!
            if (imMatches.Count == 1)
                return imMatches[0] as IDomainObject;
            // More than one in-memory match is rejected before the database is queried.
            if (imMatches.Count > 1)
                throw new InvalidOperationException("Cannot return more than one object from a descriptive Find operation");

            #region Search in backend datasource for objects


            // Assemble the SQL query according to the PropertyDescriptionEntry array
            string q = "SELECT * FROM " + MapperRegistry.GetMapper(objectType).TableName + " WHERE ";
            // The table, template object and property mapping come from the mapper registered for
            // objectType, which may differ from this mapper.
            IDomainObject modelObject = MapperRegistry.GetMapper(objectType).CreateDetachedObject();
            object[] pVals = new object[description.Length];
            int i = 0;
            PropertyMappingCollection pm = MapperHelper.GetPropertyMapping(ref modelObject);
            string dbg = string.Empty;
            foreach (PropertyDescriptionEntry pd in description)
            {
                PropertyMapping pme = pm.GetEntryByPropertyName(pd.PropertyName);
                // Collects a readable list of the criteria, used only as the message detail of
                // ObjectNotFoundException.
                dbg += string.Format("prop:{0}, field:{1}, value:{2}\n",pme.PropertyName,pme.FieldName,pd.Value);
                // Each criterion adds a positional placeholder, for example Name and Code give
                // "name=?  AND code=? " with pVals {name value, code value} in the same order; a
                // property with no mapping leaves pme null and throws NullReferenceException.
                q += pme.FieldName + "=? ";
                pVals[i] = pd.Value;
                i++;
                if (i < description.Length)
                    q += " AND ";
            }

            IDbCommand comm = Provider.GetGenericCommand(q, pVals);

            DataSet _content = Provider.ExecuteDataset(comm);
            // The backend result must also be exactly one row: several throw
            // InvalidOperationException and none throws ObjectNotFoundException.
            if (_content.Tables[0].Rows.Count > 1)
                throw new InvalidOperationException("Cannot return more than one object from a descriptive Find operation");
            else if (_content.Tables[0].Rows.Count == 0)
                throw new ObjectNotFoundException(objectType, dbg, this);

            // create the object and return it
            modelObject = MapperRegistry.GetMapper(objectType).CreateObject(_content.Tables[0].Rows[0]);
            return modelObject;
            #endregion
        }
        /// <returns>true if the object is saved correctly, false otherwise</returns>
        public virtual bool Insert(ref IDomainObject domainObj)
        {

            // The insert command is built from the object before its status or identity-map entry
            // changes.
            IDbCommand comm = Provider.GetInsertCommand(domainObj);
            // The object is in process of being saved, which means it may not even pass the right constraints
            // We therefore need to remove it from the identitymap, and then add it again when the save is sucessful
            domainObj.ObjectStatus = InnerObjectStatusEnum.Saving;

            object dummy = domainObj;
            // Removed while it has no final ID; it is re-added under a key computed from the new
            // ID.
            _idmap.Items.Remove(ref dummy);

            // Execute command
            decimal result;
            if (Provider.SupportsComplexQueries)
            {
                // The scalar must come back as a boxed decimal, or the unboxing throws
                // InvalidCastException; it is then narrowed to int for the ID.
                result = (decimal)Provider.ExecuteScalar(comm);
                domainObj.ID = (int)result;
            }
            else
            {
                Provider.ExecuteNonQuery(comm);
                // Providers that cannot return the new key from the insert statement are asked for
                // the last identity value afterwards.
                domainObj.ID = Provider.GetLastIdentityValue(this);
            }

            #region Add the object to the identity map
            MapEntry me = new MapEntry(ref domainObj, MapEntryCollection.GetKey(ref domainObj));
            _idmap.Items.Add(ref me);
            domainObj.ObjectStatus = InnerObjectStatusEnum.Loaded;
            #endregion

            // clear the cached reference lists of this type, which lack the new object
            MapperRegistry.FlushRefCache(domainObj.GetType());

            OnDataSourceContentsChanged();
            // A boxed ID is never null, so false is returned only when the provider supplies a
            // null ID.
            return (domainObj.ID != null);
        }
        public virtual bool Update(ref IDomainObject domainObj)
        {
            IDbCommand comm = Provider.GetUpdateCommand(domainObj);

            bool result;
            // Keeps the current reference so the same instance can be removed before it is
            // re-added under its current key.
            IDomainObject ooo = domainObj;
            domainObj.ObjectStatus = InnerObjectStatusEnum.Saving;
            result = Provider.ExecuteNonQuery(comm);
            domainObj.ObjectStatus = InnerObjectStatusEnum.Loaded;
            #region Update the identity map with the updated object(i.e remove and re-add)
            MapEntry me = new MapEntry(ref domainObj, MapEntryCollection.GetKey(ref domainObj));
            // Remove and re-add make the map's entry follow the key computed from the object's
            // updated properties.
            _idmap.Items.Remove(ooo);
            _idmap.Items.Add(ref me);
            domainObj.ObjectStatus = InnerObjectStatusEnum.Loaded;
            #endregion
            // clear object ref-cache
            if (domainObj is PersistentObjectBase)
                MapperRegistry.FlushRefCache(domainObj as PersistentObjectBase);
            OnDataSourceContentsChanged();
            return result;
        }
        public virtual bool Delete(ref IDomainObject domainObj)
        {
            // Removes the entry both by (type, ID) and by instance, covering an entry whose key no
            // longer matches the ID.
            _idmap.Items.Remove(domainObj.GetType(), domainObj.ID);
            object dummy = domainObj;
            _idmap.Items.Remove(dummy);
            // An object without an ID has no row in storage, so only the map entries are dropped
            // and true is returned.
            if (domainObj.ID != null)
            {

                IDbCommand comm = Provider.GetDeleteCommand(domainObj);

                bool result = Provider.ExecuteNonQuery(comm);
                // clear the cached reference lists of this type
                MapperRegistry.FlushRefCache(domainObj.GetType());
                OnDataSourceContentsChanged();
                return result;
            }
            else
                return true;
        }
        public SaveResultEnum Save(ref IDomainObject domainObj)
        {
            // A null ID throws NullReferenceException here; IDs that are neither int nor string
            // return Failure without touching storage.
            if (domainObj.ID.GetType() == typeof(int))
            {
                // ID 0 means a new object and goes to Insert; any other int, for example 42, goes
                // to Update.
                if ((int)domainObj.ID == 0)
                    return Insert(ref domainObj) ? SaveResultEnum.Insert : SaveResultEnum.Failure;
                else
                    return Update(ref domainObj) ? SaveResultEnum.Update : SaveResultEnum.Failure;
            }
            else if (domainObj.ID.GetType() == typeof(string))
            {
                // An empty string ID means a new object, mirroring 0 for int IDs.
                if ((string)domainObj.ID == string.Empty)
                    return Insert(ref domainObj) ? SaveResultEnum.Insert : SaveResultEnum.Failure;
                else
                    return Update(ref domainObj) ? SaveResultEnum.Update : SaveResultEnum.Failure;
            }
            else
                return SaveResultEnum.Failure;
        }
        public virtual void Reread(ref IDomainObject domainObj)
        {
            // Taken out of the map while reloading; if the query does not return exactly one row
            // the object stays out of the map and keeps its old values.
            if (_idmap.Items.Contains(ref domainObj))
                _idmap.Items.Remove(domainObj);

            DataSet _content;

            string query =
                string.Format(ctextSelectSingleObject, TableName, PKName, "?");

            IDbCommand comm = Provider.GetGenericCommand(query, new object[] { domainObj.ID });

            _content = Provider.ExecuteDataset(comm);
            if (_content.Tables[0].Rows.Count == 1)
            {
                object o = domainObj;
                domainObj.ObjectStatus = InnerObjectStatusEnum.Loading;
                // Values are written into the same instance, so existing references see the
                // reloaded state.
                AssignPropertyValuesFromDR(
                    _content.Tables[0].Rows[0],
                    ref o);
                domainObj.ObjectStatus = InnerObjectStatusEnum.Loaded;
                _idmap.Items.Add(new MapEntry(ref domainObj, MapEntryCollection.GetKey(ref domainObj)));
            }
        }

        private IDataProvider GetProvider()
        {
            // Configuration.DataProviders is keyed by the StorageMode name; the stored value must
            // be an Assembly.
            Assembly entry = (Assembly)Configuration.DataProviders[Configuration.StorageMode.ToString()];
            Type[] types = entry.GetExportedTypes();
            Type[] itypes;
            IDataProvider provider;
            ConstructorInfo cInfo;

            foreach (Type t in types)
            {
                itypes = t.GetInterfaces();
                foreach (Type i in itypes)
                    if (i.Equals(typeof(IDataProvider)))
                    {
                        // Uses the first exported type implementing IDataProvider in reflection's
                        // enumeration order; without a public parameterless constructor cInfo is
                        // null and the call throws.
                        cInfo = t.GetConstructor(new Type[0]);
                        provider = (IDataProvider)cInfo.Invoke(null);
                        return provider;
                    }
            }
            return null;
        }

        public static bool CompareIDs(object id1, object id2)
        {
            // Null on either side is never equal, and differing runtime types such as 5 and "5"
            // return false.
            if (id1 == null || id2 == null)
                return false;

            if (id1.GetType() == id2.GetType())
            {
                // Only int and string IDs are compared by value; any other matching type throws
                // NotImplementedException.
                if (id1.GetType() == typeof(int))
                    return (int)id1 == (int)id2;
                else if (id1.GetType() == typeof(string))
                    return (string)id1 == (string)id2;
                else
                    throw new NotImplementedException("Comparing IDs of types other than int or string is not implemented");
            }
            else
                return false;
        }

        #endregion
        #region Constructors
        /// <summary>
        /// Set by UpdateList so the per-row Insert, Update and Delete calls raise no event of their
        /// own.
        /// </summary>
        private bool _lockEvents = false;
        public MapperBase(IDataProvider provider, IdentityMap map)
        {
            _provider = provider;
            // Without an explicit provider one is created from Configuration through GetProvider.
            if (_provider == null)
                _provider = GetProvider();
            // Register this mapper
            MapperRegistry.RegisterMapper(this);

            // Registration happens before the identity map is assigned; only the first mapper
            // registered for a domain type is kept.
            if (map == null)
                _idmap = IdentityMap.GlobalMap;
            else
                _idmap = map;
        }
        public MapperBase() : this(null, null) { }
        #endregion

        #region METHODS FOR CACHING DOMAIN LOGIC BEHAVIOUR ON THE CLIENT
        /// <summary>
        /// Fetchs all rows from the content table
        /// </summary>
        /// <returns>The static list</returns>
        public virtual System.Data.DataTable RequestFullList()
        {
            // Reads all rows of TableName through a generic command and returns the first table.
            return Provider.ExecuteDataset(Provider.GetGenericCommand("SELECT * FROM " + TableName)).Tables[0];
        }
        /// <summary>
        /// Applies the changes recorded in a DataTable row by row; unchanged rows are skipped.
        /// </summary>
        public virtual void UpdateList(DataTable dataTable)
        {
            if (dataTable == null)
                return;

            IDomainObject en = null;
            LockEvents = true;
            try
            {

            foreach (DataRow row in dataTable.Rows)
            {
                switch (row.RowState)
                {
                    case DataRowState.Added:
                        try
                        {
                            // Resets the key to 0 so the new row is treated as unsaved; a failure
                            // to set it, such as on a read-only column, is ignored.
                            row[this.PKName] = 0;
                        }
                        catch
                        {
                        }
                        en = CreateObject(row);
                        Insert(ref en);
                        // Writes the generated ID back so the table matches storage after
                        // AcceptChanges.
                        row[this.PKName] = en.ID;
                        break;
                    case DataRowState.Modified:
                        en = CreateObject(row);
                        Update(ref en);
                        break;
                    case DataRowState.Deleted:
                        // CreateObject reads a deleted row's Original values, so the object still
                        // carries its ID for Delete.
                        en = CreateObject(row);
                        Delete(ref en);
                        break;
                }
            }
            // Called only after every row has been applied; an exception leaves the row states as
            // they were and skips the closing event.
            dataTable.AcceptChanges();
            }
            finally
            {
            // LockEvents is cleared even when an exception ends the loop early, so later change
            // events are still raised.
            LockEvents = false;
            }
            // One event for the whole batch, raised after LockEvents is cleared.
            OnDataSourceContentsChanged();
        }

        protected bool LockEvents
        {
            set { _lockEvents = value; }
            get { return _lockEvents; }
        }

        public event DataSourceContentsChangedEventHandler DataSourceContentsChanged;
        protected virtual void OnDataSourceContentsChanged()
        {
            // Suppressed while LockEvents is set; a null delegate means no subscribers.
            if (!_lockEvents)
                if (DataSourceContentsChanged != null)
                    DataSourceContentsChanged(this, new EventArgs());
        }
        #endregion

        /// <summary>
        /// Gets a DataSet representing a specified entity (i.e. Object card)
        /// </summary>
        /// <param name="objectId">The id of the entity to be used, if 0 nullable property values will be presented</param>
        public virtual DataSet GetObjectCard(int objectId)
        {
            // ID 0 yields a detached instance with default values; any other ID loads the object
            // through Find, which throws if it does not exist.
            IDomainObject entity = CreateDetachedObject();
            if (objectId != 0)
                entity = (IDomainObject)Find(objectId);
            else
                entity.ID = 0;

            // The provider calls OnParseReference back while building the command, which forwards
            // to ObjectCardCommandCreated subscribers.
            IDbCommand comm = Provider.GetObjectCardCommand(entity, new ObjectCardCommandCreatedDelegate(OnParseReference));

            System.Data.DataSet ds = Provider.ExecuteDataset(comm);
            // With no stored row, a row is added from the entity's mapped properties, with
            // unmapped columns set to DBNull.
            if (ds.Tables[0].Rows.Count==0)
                MapperHelper.CreateDataRow(entity, ds.Tables[0]);
            else
            {
                PropertyMappingCollection pm = MapperHelper.GetPropertyMapping(ref entity);
                // Existing rows are only written to the trace output field by field; the DataSet
                // is returned unchanged.
                foreach (DataRow dr in ds.Tables[0].Rows)
                    foreach (PropertyMapping p in pm)
                        System.Diagnostics.Trace.WriteLine(p.FieldName + " " + dr[p.FieldName].ToString());
            }

            return ds;
        }
        public PropertyMappingCollection GetPropertyMapping(IDomainObject obj)
        {
            return MapperHelper.GetPropertyMapping(ref obj);
        }

        public event ObjectCardCommandCreatedDelegate ObjectCardCommandCreated;
        /// <summary>
        /// Re-raises the provider's callback with this mapper as sender.
        /// </summary>
        protected virtual void OnParseReference(object sender, ObjectCardCommandCreatedEventArgs e)
        {
            if (ObjectCardCommandCreated != null)
                ObjectCardCommandCreated(this, e);
        }



    }
}

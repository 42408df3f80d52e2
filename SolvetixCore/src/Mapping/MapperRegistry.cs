/*
 * Keeps a static table of mappers keyed by the ToString() of each mapper's domain object type,
 * filled by MapperBase's constructor and read by GetMapper, which throws MapperNotFoundException
 * for unknown names. It also offers flush helpers that walk IdentityMap.GlobalMap to drop cached
 * reference lists or whole objects of a type.
 */
using System;
using System.Collections;
namespace Solvetix.Core.Mapping
{
	public sealed class MapperRegistry
	{
		#region Exceptions
        public class MapperNotFoundException : Exception
		{
            public MapperNotFoundException(Type persistentType)
                : this(persistentType.ToString())
			{
			}
            public MapperNotFoundException(string persistentType)
                : base(string.Format("Data mapper for type {0} is not registered", persistentType))
			{
			}
		}
		#endregion

        #region Fields
        static Hashtable _registry = new Hashtable();
        #endregion

        #region Properties
        public static Hashtable Registry
        {
            get { return _registry; }
        }
        #endregion

        #region Methods
        public static void RegisterMapper(MapperBase mapper)
        { 
            Type type = mapper.DomainObjectType;
            // The first mapper registered for a type wins; later ones are ignored without error,
            // and a null DomainObjectType throws NullReferenceException.
            if (!Registry.ContainsKey(type.ToString()))
                Registry.Add(mapper.DomainObjectType.ToString(), mapper);
        }
		// Return a mapper based on the type of the domain object
        public static MapperBase GetMapper(Type objectType)
        {
            return GetMapper(objectType.ToString());
        }
        // Return a mapper based on type specified by the argument string
        public static MapperBase GetMapper(string objectType)
        {
            // The string must have the same form as Type.ToString() for the lookup to match.
            if (!Registry.ContainsKey(objectType))
                throw new MapperNotFoundException(objectType);
            return (MapperBase)Registry[objectType];
        }
		public static void UnregisterMapper(MapperBase mapper)
		{
            if (!Registry.ContainsKey(mapper.DomainObjectType.ToString()))
                throw new MapperNotFoundException(mapper.DomainObjectType);
            Registry.Remove(mapper.DomainObjectType.ToString());
		}
        public static bool FlushRefCache(PersistentObjectBase obj)
        {
            bool flushOccured = false;

            foreach (MapEntry me in IdentityMap.GlobalMap.Items)
                if (me.EntryObject is PersistentObjectBase)
                    flushOccured |= (me.EntryObject as PersistentObjectBase).FlushRefCache(obj);

            // True when any cached object reports that it dropped something.
            return flushOccured;
        }
        /// <summary>
        /// Asks every cached object in the global map to drop its cached lists of objects of objtype.
        /// </summary>
        public static void FlushRefCache(Type objtype)
        {
            foreach (MapEntry me in IdentityMap.GlobalMap.Items)
                if (me.EntryObject is PersistentObjectBase)
                    (me.EntryObject as PersistentObjectBase).FlushRefCache(objtype);
        }
        public static void FlushObjects(Type objtype)
        {
            FlushRefCache(objtype);

            bool removeLoop;
            do
            {
                removeLoop = false;
                // The enumeration starts over after each removal instead of continuing over the
                // changed collection; only exact type matches are removed, not subclasses.
                foreach (MapEntry me in IdentityMap.GlobalMap.Items)
                    if (me.EntryObject.GetType().Equals(objtype))
                    {
                        IdentityMap.GlobalMap.Items.Remove(me);
                        removeLoop = true;
                        break;
                    }
            } while (removeLoop);
        }
        #endregion

        public static void Clear()
        {
            // Only the mapper table is emptied; identity-map contents remain.
            _registry.Clear();
        }
	}
}

using System;
using System.Collections;
using System.Reflection;
using Solvetix.Core.Interfaces;
using Solvetix.Core.Mapping;

namespace Solvetix.Core
{
	/// <summary>
	/// Base of the mapped entities: reaches its mapper and loads the 1:N references declared by
	/// ReferenceDescription attributes on the class, caching each loaded list under its name.
	/// </summary>
	public abstract class PersistentObjectBase
	{
		private Hashtable _cache = new Hashtable();

		/// <summary>
		/// Loaded reference lists by reference name.
		/// </summary>
		public Hashtable Cache
		{
			get { return _cache; }
		}

		public MapperBase MyMapper
		{
			get { return MapperRegistry.GetMapper(GetType()); }
		}

		/// <summary>
		/// Calls a public instance method of the mapper by name.
		/// </summary>
		public object InvokeMapperMember(MapperBase mapper, string memberName, object[] args)
		{
			return mapper.GetType().InvokeMember(memberName, BindingFlags.InvokeMethod | BindingFlags.Public | BindingFlags.Instance | BindingFlags.Static, null, mapper, args);
		}

		public object InvokeMapperMember(string memberName, object[] args)
		{
			return InvokeMapperMember(MyMapper, memberName, args);
		}

		/// <summary>
		/// Loads (or returns the cached) list for the ReferenceDescription named refName, through
		/// the loader type the description names.
		/// </summary>
		public IDomainObjectList Load1toNReference(string refName)
		{
			foreach (ReferenceDescription rd in GetType().GetCustomAttributes(typeof(ReferenceDescription), true))
			{
				if (rd.Name != refName) continue;
				ReferenceDescription descriptor = (ReferenceDescription)rd.Clone();
				descriptor.GetForeignKey = new ReferenceDescription.GetForeignKeyValueDelegate(GetPropertyValue);
				ILoaderStrategy loader = (ILoaderStrategy)Activator.CreateInstance(descriptor.LoaderType);
				PersistentObjectBase self = this;
				return loader.LoadReference(ref self, descriptor);
			}
			throw new SolvetixException(string.Concat("No reference ", refName, " is declared on ", GetType().FullName));
		}

		private object GetPropertyValue(string propName)
		{
			return GetType().GetProperty(propName).GetValue(this, null);
		}

		/// <summary>
		/// Drops every cached list that holds obj. Returns true if any was dropped.
		/// </summary>
		public bool FlushRefCache(PersistentObjectBase obj)
		{
			ArrayList drop = new ArrayList();
			foreach (DictionaryEntry e in _cache)
				if (e.Value is IList && ((IList)e.Value).Contains(obj))
					drop.Add(e.Key);
			foreach (object key in drop)
				_cache.Remove(key);
			return drop.Count > 0;
		}

		/// <summary>
		/// Drops every cached list of references to objects of objType. Returns true if any was
		/// dropped.
		/// </summary>
		public bool FlushRefCache(Type objType)
		{
			ArrayList drop = new ArrayList();
			foreach (ReferenceDescription rd in GetType().GetCustomAttributes(typeof(ReferenceDescription), true))
				if (rd.ReferenceType == objType && _cache.Contains(rd.Name))
					drop.Add(rd.Name);
			foreach (object key in drop)
				_cache.Remove(key);
			return drop.Count > 0;
		}
	}
}

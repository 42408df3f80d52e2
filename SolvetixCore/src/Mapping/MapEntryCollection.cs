/*
 * Keeps identity-map entries in one list guarded by its SyncRoot lock. Lookups scan from the end,
 * so the newest matching entry wins, and they compare each entry object's current type and ID, so
 * an ID changed after Add is still found. Entries can be removed by entry, by object, or by type
 * and ID.
 */
using System;
using System.Collections;
using Solvetix.Core.Interfaces;

namespace Solvetix.Core.Mapping
{
	/// <summary>
	/// The entries of an identity map. An object's key is its type and current ID, so lookups
	/// follow an ID that changed after the entry was added; the newest entry wins.
	/// </summary>
	public class MapEntryCollection : IEnumerable
	{
		private ArrayList _entries = new ArrayList();

		/// <summary>
		/// For an object of type Shop.Order with ID 42 the key is "Shop.Order#42"; FindByKey splits
		/// it back at the last '#'.
		/// </summary>
		public static object GetKey(ref IDomainObject obj)
		{
			return obj.GetType().FullName + "#" + Convert.ToString(obj.ID);
		}

		public object SyncRoot
		{
			get { return _entries.SyncRoot; }
		}

		public IEnumerator GetEnumerator()
		{
			return _entries.GetEnumerator();
		}

		private MapEntry FindById(object id, Type objectType)
		{
			lock (SyncRoot)
				for (int i = _entries.Count - 1; i >= 0; i--)
				{
					MapEntry me = (MapEntry)_entries[i];
					// The type must match exactly, so an entry for a subclass is not found under
					// its base type.
					if (me.EntryObject.GetType() == objectType && MapperBase.CompareIDs(me.EntryObject.ID, id))
						return me;
				}
			return null;
		}

		private MapEntry FindByKey(object key)
		{
			string k = (string)key;
			int sep = k.LastIndexOf('#');
			string typeName = k.Substring(0, sep), id = k.Substring(sep + 1);
			lock (SyncRoot)
				for (int i = _entries.Count - 1; i >= 0; i--)
				{
					MapEntry me = (MapEntry)_entries[i];
					// IDs are compared as strings here, unlike FindById, so an ID of 42 or "42"
					// both match the key "Shop.Order#42".
					if (me.EntryObject.GetType().FullName == typeName && Convert.ToString(me.EntryObject.ID) == id)
						return me;
				}
			return null;
		}

		public MapEntry this[object id, Type objectType]
		{
			get { return FindById(id, objectType); }
		}

		public MapEntry this[object key]
		{
			get { return FindByKey(key); }
		}

		public bool Contains(object id, Type objectType)
		{
			return FindById(id, objectType) != null;
		}

		public bool Contains(ref IDomainObject obj)
		{
			// Matches by reference, not by key, so an equal but separate instance is not found.
			lock (SyncRoot)
				foreach (MapEntry me in _entries)
					if (me.EntryObject == obj)
						return true;
			return false;
		}

		public void Add(ref MapEntry entry)
		{
			lock (SyncRoot)
				_entries.Add(entry);
		}

		public void Add(MapEntry entry)
		{
			Add(ref entry);
		}

		/// <summary>
		/// Removes the given entry, or every entry holding the given object.
		/// </summary>
		public void Remove(object obj)
		{
			// Walks backward so RemoveAt does not skip the entry that shifts into the removed
			// slot.
			lock (SyncRoot)
				for (int i = _entries.Count - 1; i >= 0; i--)
				{
					MapEntry me = (MapEntry)_entries[i];
					if (me == obj || me.EntryObject == obj)
						_entries.RemoveAt(i);
				}
		}

		public void Remove(ref object obj)
		{
			Remove(obj);
		}

		public void Remove(Type objectType, object id)
		{
			lock (SyncRoot)
				for (int i = _entries.Count - 1; i >= 0; i--)
				{
					MapEntry me = (MapEntry)_entries[i];
					if (me.EntryObject.GetType() == objectType && MapperBase.CompareIDs(me.EntryObject.ID, id))
						_entries.RemoveAt(i);
				}
		}
	}
}

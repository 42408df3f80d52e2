/*
 * Holds mapped objects in a plain list; removal arrives as a notice that drops the object when
 * present.
 */
using System.Collections;
using Solvetix.Core.Interfaces;

namespace Solvetix.Core.Criteria
{
	/// <summary>
	/// A plain list of mapped objects.
	/// </summary>
	public class BaseEntityCollection : CollectionBase, IDomainObjectList
	{
		public int Add(IDomainObject obj)
		{
			return List.Add(obj);
		}

		/// <summary>
		/// An absent object is ignored, so a repeated notice changes nothing.
		/// </summary>
		public void OnObjectRemoved(ref IDomainObject objectToRemove)
		{
			if (List.Contains(objectToRemove))
				List.Remove(objectToRemove);
		}
	}
}

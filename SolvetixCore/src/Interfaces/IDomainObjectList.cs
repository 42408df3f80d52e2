/*
 * An IList with one more callback, which takes the object to remove by ref.
 */
using System.Collections;
using Solvetix.Core.Data;
using Solvetix.Core.Mapping;

namespace Solvetix.Core.Interfaces
{
	public interface IDomainObjectList : IList
	{
		void OnObjectRemoved( ref IDomainObject objectToRemove );
	}
}

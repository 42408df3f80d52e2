/*
 * Declares a test that says whether a domain object or a data row matches.
 */
using System.Data;
using Solvetix.Core.Interfaces;

namespace Solvetix.Core.Data
{
	public interface ICriteria
	{
		bool IsSatisfiedBy( IDomainObject obj );
		bool IsSatisfiedBy( DataRow row );
	}
}

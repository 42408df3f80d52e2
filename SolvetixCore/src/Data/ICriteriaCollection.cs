/*
 * Declares a match test over a domain object or a data row, in the same shape as ICriteria.
 */
using System.Data;
using Solvetix.Core.Interfaces;

namespace Solvetix.Core.Data
{
	public interface ICriteriaCollection
	{
		bool IsSatisfiedBy( IDomainObject obj );
		bool IsSatisfiedBy( DataRow row );
	}
}

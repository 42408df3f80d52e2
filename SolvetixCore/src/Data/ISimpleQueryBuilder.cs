/*
 * Declares a query builder: criteria are added, a data provider and a return type are set, and the
 * query then runs to give either a DataSet or a domain object list.
 */
using System;
using System.Data;
using Solvetix.Core.Interfaces;

namespace Solvetix.Core.Data
{
	public interface ISimpleQueryBuilder
	{
		void AddCriteria( ICriteria criteria );
		DataSet ExecuteDatasetQuery();
		IDomainObjectList ExecuteDomainQuery();
		
		System.Type ReturnObjectType { get; set; }
		ICriteriaCollection CriteriaList { get; }
		IDataProvider Provider { get; set; }
	}
}

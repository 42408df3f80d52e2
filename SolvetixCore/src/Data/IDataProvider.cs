/*
 * Declares the storage access the mappers use: builders for commands, runners for them, and the
 * connection and transaction a provider holds. Configuration.Provider builds one instance from the
 * assembly registered for the storage mode, and TransactionProxy opens connections and
 * transactions through it and runs intercepted calls inside CurrentContext.
 */
using System;
using System.Data;
using System.Runtime.Remoting.Contexts;
using Solvetix.Core.Interfaces;
using Solvetix.Core.Mapping;
using Solvetix.Core.Metadata;

namespace Solvetix.Core.Data
{
	/// <summary>
	/// Storage access used by the mappers and data commands. Parameters in command text are
	/// written as '?'.
	/// </summary>
	public interface IDataProvider
	{
		IDataProvider Create();

		IDbCommand GetGenericCommand( string cmdText, params object[] Parameters );
		IDbCommand GetInsertCommand( IDomainObject domainObj );
		IDbCommand GetUpdateCommand( IDomainObject domainObj );
		IDbCommand GetDeleteCommand( IDomainObject domainObj );
		IDbCommand GetSelectCommand( object id, string tableName, string PKFieldName );
		IDbCommand GetSelectListCommand( string tableName );
		IDbCommand GetObjectCardCommand( IDomainObject obj, ObjectCardCommandCreatedDelegate onParseReferenceCallback );
		IDbCommand GetAddFieldCommand( FieldDesc field );
		IDbCommand GetDeleteFieldCommand( FieldDesc field );

		DataSet ExecuteDataset( IDbCommand selectCmd );
		bool ExecuteNonQuery( IDbCommand nqryCmd );
		object ExecuteScalar( IDbCommand sclrCmd );
		object GetLastIdentityValue( MapperBase mapper );
		bool SupportsComplexQueries { get; }

		IDbConnection CreateConnection();
		IDbTransaction CreateTransaction( IDbConnection currentConn );
		/// <summary>
		/// TransactionProxy reads this both to choose a transaction to reuse and to commit or roll
		/// back, so null means no transaction is open.
		/// </summary>
		IDbTransaction Transaction { get; }
		Context CurrentContext { get; }

		void RequestLogging( SqlCommandLog logStorage, bool enable );
		void AddLog( SqlLogEntry e );
	}
}

using System;
using System.Data;
using System.Data.SqlClient;
using System.Collections;
using System.Runtime.Remoting.Contexts;
using System.Text;
using System.Text.RegularExpressions;
using Solvetix.Core;
using Solvetix.Core.Interfaces;
using Solvetix.Core.Mapping;
using Solvetix.Core.Metadata;
using System.Threading;

using Solvetix.Core.Attributes;

using ZalteRex.Licensing;



namespace Solvetix.Core.Data
{
	/// <summary>
	/// SQLDataProvider package serves as an extension implementing IDataProvider interface
	/// to provide seamless interaction with any system supporting ANSI-standard SQL.
	/// </summary>
	public class SQLDataProvider : IDataProvider
	{
		private const string transSlotName = "_transaction";
		private const string connSlotName = "_connection";

		internal delegate void PostProcessDataSetHandler( ref System.Data.DataSet ds );

		internal  SQLDataProvider.PostProcessDataSetHandler PostProcessRequest;

		private PostProcessHandler1 handler;

		private DateTime _dtnotset;
		private bool _loggingEnabled;
		private SqlCommandLog _logStorage;


		protected void OnPostProcess(ref DataSet ds)
		{
			if(null==PostProcessRequest) return;
			object[] args = new object[1];
			args[0] = ds;
			PostProcessRequest.DynamicInvoke( args );
			ds = (DataSet)args[0];
		}

		private void attachPostProcessHandler( PostProcessDataSetHandler target )
		{
			if( null == PostProcessRequest )
			{
				PostProcessRequest = target;
			}
			else
			{
				PostProcessRequest += target;
			}
		}

		/// <summary>
		/// Wires the licence post-processing of ZalteRexLicensing into every ExecuteDataset.
		/// </summary>
		public SQLDataProvider()
		{
			handler = new PostProcessHandler1();
			attachPostProcessHandler(handler.PostProcessDataSet);
		}

		#region IDataProvider methods
		/// <summary>
		/// Method denotes object creator behavior ensuring that all IDataProvider inheritants
		/// are capable of creating instances of themselves, without exposing their type.
		/// </summary>
		/// <returns>IDataProvider reference</returns>
		IDataProvider IDataProvider.Create()
		{
			return new SQLDataProvider();
		}


		/// <summary>
		/// Preconfigures O/R mapper instance for the domain object in hand, this process is put into
		/// separate method since it's capable of caching mapping rules for the further usage.
		/// </summary>
		/// <param name="domainObj">domain object instance to initialize mapper for</param>
		/// <param name="mapper">initialized mapper</param>
		/// <param name="propList">initialized property mapping instance</param>
		/// <param name="tableAttr">mapping rules for the object's DB representation</param>
		private void Prepare(IDomainObject domainObj, out MapperBase mapper, out PropertyMappingCollection propList, out TableMapping tableAttr)
		{
			mapper = MapperRegistry.GetMapper(domainObj.GetType());
			propList = MapperHelper.GetPropertyMapping(ref domainObj);
			tableAttr = (TableMapping) Attribute.GetCustomAttribute(domainObj.GetType(), typeof(TableMapping));

		}


		/// <summary>
		/// Method creates a generic command of any complexity, supposing that it's going to be
		/// sent unchanged to the database.
		/// </summary>
		/// <param name="cmdText">command's SQL text with '?' instead of parameters</param>
		/// <param name="Parameters">parameter values list</param>
		/// <returns>command prepared to be sent to the database</returns>
		public IDbCommand GetGenericCommand(string cmdText, params object[] Parameters)
		{
			SqlCommand cmd = new SqlCommand();
			string strSQL = "";
			int i, j=0;
			// replacing our simple wildcard with SQL's and enumerating parameters
			for(i=0;i<=cmdText.Length-1;i++)
				if(cmdText[i]=='?')
				{
					j++;
					strSQL += string.Format("@p{0}", j);
				}
				else
					strSQL += cmdText[i];
			
			
			// adding parameters
			j=0;
			if(Parameters!=null)
			{
				bool bBinaryDetected;
				foreach(object val in Parameters)
				{
					bBinaryDetected=false;
					j++;
					// preparing comma-separated parameter lists for arrays of scalar values
					if(val!=null && val.GetType().IsSubclassOf(typeof(Array)))
					{

						Array a = (Array)val;
						if(a.Length==0)
							strSQL = Regex.Replace(strSQL, "@p"+j.ToString()+"(?!\\d)", "(0)");
						string strValList = "";
						ArrayList elemParams = new ArrayList();
						for(int k=0; k<a.Length; k++)
						{
							object elem = a.GetValue(k);
							if(elem.GetType() == typeof(byte))
							{
								bBinaryDetected = true;
								break;
							}

							string strElemName = string.Format("@p{0}_{1}", j, k);
							strValList+=strElemName;
							elemParams.Add(new SqlParameter(strElemName, elem));
							if(k<a.Length-1)
								strValList+=",";
						}

						if(!bBinaryDetected)
						{
							strSQL = Regex.Replace(strSQL, "@p"+j.ToString()+"(?!\\d)", "("+strValList+")");
							foreach(SqlParameter elemParam in elemParams)
								cmd.Parameters.Add(elemParam);
						}

						else
							cmd.Parameters.Add(
								new SqlParameter(string.Format("@p{0}", j), val));

					}
					// adding simple scalar values as params
					else if(val!=null)
						cmd.Parameters.Add(
							new SqlParameter(string.Format("@p{0}", j), val));
					else
						cmd.Parameters.Add(
							new SqlParameter(string.Format("@p{0}", j), DBNull.Value));
				}
			
			}
				

			// final steps
			cmd.CommandText = strSQL;
			cmd.CommandType = CommandType.Text;
			return cmd;
		}



		internal string DT_NOTSET
		{
			get
			{
				return this._dtnotset.ToString("yyyy/MM/dd");
			}
		}

		/// <summary>
		/// Method creates a command capable of inserting as it bases on domain object's properties
		/// and mapping rules of the last.
		/// </summary>
		/// <param name="domainObj">domain object submitted for insert</param>
		/// <returns>prepared insert command</returns>
		public IDbCommand GetInsertCommand(IDomainObject domainObj)
		{
			// Speed optimized by reducing GetProperty amounts
			// and using StringBuilder where possible


			SqlCommand cmd = new System.Data.SqlClient.SqlCommand();
			StringBuilder strSQL = new StringBuilder();
			MapperBase curMapper;
			PropertyMappingCollection curPropList;
			TableMapping curTableAttr;			
			Prepare(domainObj, out curMapper, out curPropList, out curTableAttr);

			
			strSQL.AppendFormat("INSERT INTO {0} (", curTableAttr.TableName);
			
			object val;			
			int i =0;
			string strVals = "";
			ArrayList acceptedProps = new ArrayList();
			foreach(PropertyMapping curProp in curPropList)
			{	
					i++;
				if( (!curProp.IsPK) && (!curProp.IsReadonly) &&
					(curProp.PropertyInfo.DeclaringType.Equals(curProp.PropertyInfo.ReflectedType)))
				{

					val = curProp.PropertyInfo.GetValue(domainObj, null);

					switch(curProp.PropertyInfo.PropertyType.Name)
					{
						case "DateTime":
							if(val != null)
								if ( ((DateTime)val).ToString("yyyy/MM/dd") != this.DT_NOTSET)
								{
									strVals +=  string.Format("{0},", curProp.FieldName);
									acceptedProps.Add( curProp );
								}
							break;

						case "Decimal":
							if(val != null)
								if ((decimal)val != Decimal.MinValue)
								{
									strVals +=  string.Format("{0},", curProp.FieldName);
									acceptedProps.Add( curProp );
								}
							break;

						case "Int32":
							if(val != null)
								if ((int)val != Int32.MinValue)
								{
									strVals +=  string.Format("{0},", curProp.FieldName);
									acceptedProps.Add( curProp );
								}
							break;

						default:
							if(val != null)
								if(!curProp.Nillable || (curProp.Nillable && ((IComparable)val).CompareTo(curProp.NilValue)!=0))
								{
									strVals +=  string.Format("{0},", curProp.FieldName);
									acceptedProps.Add( curProp );
								}
							break;
					}


				}
					

			}
			if (domainObj.MDEntityID > 0)
			{
				foreach (FieldDesc curProp in MDService.GetFieldsList(domainObj.MDEntityID)	)
					strVals += string.Format("{0},", curProp.FieldName);					
				
			}

			strVals=strVals.Substring(0, strVals.Length-1);
			strSQL.Append(strVals);
			strSQL.Append(") VALUES (");

			i = 0;
			strVals = "";
			string strPK = "";
			foreach(PropertyMapping curProp in acceptedProps)
			{	
				i++;
				if( (!curProp.IsPK) && (!curProp.IsReadonly) &&
					(curProp.PropertyInfo.DeclaringType.Equals(curProp.PropertyInfo.ReflectedType)))
				{
					string strParamName = string.Format("@val{0}", curProp.FieldName);
					val = curProp.PropertyInfo.GetValue(domainObj, null);

					switch(curProp.PropertyInfo.PropertyType.Name)
					{
						case "DateTime":
							if(val != null)
								if (((DateTime)val).ToString("yyyy/MM/dd") != this.DT_NOTSET)
								{
									strVals += strParamName  + ",";
									cmd.Parameters.Add(
										new SqlParameter(strParamName, val));
								}
							break;

						case "Decimal":
							if(val != null)
								if ((decimal)val != Decimal.MinValue)
								{
									strVals += strParamName  + ",";
									cmd.Parameters.Add(
										new SqlParameter(strParamName, val));
								}
							break;

						default:
							strVals += strParamName  + ",";
							cmd.Parameters.Add(
								new SqlParameter(strParamName, val));
							break;
					}

				}
				else
				{
					strPK = curProp.FieldName;
				}
			}
			if (domainObj.MDEntityID > 0)
			{
				foreach (FieldDesc curProp in MDService.GetFieldsList(domainObj.MDEntityID))
				{	

						string strParamName = string.Format("@val{0}", curProp.FieldName);
						strVals += strParamName  + ",";
						object mdval = domainObj.GetMDProperty(curProp.FieldName);
						if (mdval == null) mdval = DBNull.Value;
						cmd.Parameters.Add(
							new SqlParameter(strParamName, mdval));
					
				}
			}

			strVals=strVals.Substring(0, strVals.Length-1);
			strSQL.Append(strVals);
			strSQL.Append("); SELECT @@IDENTITY;");

			// final steps
			cmd.CommandText = strSQL.ToString();
			cmd.CommandType = CommandType.Text;
			strSQL = null;
			return cmd;
		}


		/// <summary>
		/// Method creates a command capable of updating as it bases on domain object's properties
		/// and mapping rules of the last.
		/// </summary>
		/// <param name="domainObj">domain object submitted for update</param>
		/// <returns>prepared update command</returns>
		public IDbCommand GetUpdateCommand(IDomainObject domainObj)
		{
			// Speed optimized by reducing GetProperty amounts
			// and using StringBuilder where possible
			SqlCommand cmd = new System.Data.SqlClient.SqlCommand();
			StringBuilder strSQL = new StringBuilder();
			MapperBase curMapper;
			PropertyMappingCollection curPropList;
			TableMapping curTableAttr;
			Prepare(domainObj, out curMapper, out curPropList, out curTableAttr);

			
			strSQL.AppendFormat("UPDATE {0} SET ", curTableAttr.TableName);

			object val;
			string strParamName="";
			string strPK="",
				strPKParamName="";
			object PKValue;

			string strSetPart="";
			foreach(PropertyMapping curProp in curPropList)
			{
				if(!curProp.IsPK && !curProp.IsReadonly)
				{

					strParamName = string.Format("@val{0}", curProp.FieldName);
					val = curProp.PropertyInfo.GetValue(domainObj, null);

					switch(curProp.PropertyInfo.PropertyType.Name)
					{
						case "DateTime":
							if(val == null || ((DateTime)val).ToString("yyyy/MM/dd") == this.DT_NOTSET)
								val = DBNull.Value;
							break;

						case "Decimal":
							if(val == null || (decimal)val == Decimal.MinValue)
								val = DBNull.Value;
							break;

						case "Int32":
							if(val == null || (int)val == Int32.MinValue)
								val = DBNull.Value;
							break;
					}	
					
					// generating SET part
					strSetPart+=string.Format("{0}={1},", curProp.FieldName, strParamName);



					if(curProp.Nillable)
						if (val == null || val == DBNull.Value || ((IComparable)val).CompareTo(curProp.NilValue)==0)
							cmd.Parameters.Add(
								new SqlParameter(strParamName, DBNull.Value));
						else
							cmd.Parameters.Add(
								new SqlParameter(strParamName, val));
					else
						cmd.Parameters.Add(
							new SqlParameter(strParamName, val));
				}
				else if (curProp.IsPK && !curProp.IsReadonly)
				{

					strPK = curProp.FieldName;
					strPKParamName = string.Format("@val{0}", strPK );
					PKValue = curProp.PropertyInfo.GetValue(domainObj, null);
					cmd.Parameters.Add(
						new SqlParameter(strPKParamName, PKValue));
				}
			}
			if (domainObj.MDEntityID > 0)
			{
				foreach (FieldDesc curProp in MDService.GetFieldsList(domainObj.MDEntityID))
				{	
						strParamName = string.Format("@val{0}", curProp.FieldName);

					object mdval = domainObj.GetMDProperty(curProp.FieldName);
					strSetPart += string.Format("{0}={1},", curProp.FieldName, strParamName);
					if (mdval != null)
						cmd.Parameters.Add(
							new SqlParameter(strParamName, mdval));
					else
						cmd.Parameters.Add(
							new SqlParameter(strParamName, DBNull.Value));

				}
			}


			strSetPart=strSetPart.Substring(0, strSetPart.Length-1);
			strSQL.Append(strSetPart);
			strSQL.AppendFormat(" WHERE {0}={1}", strPK, strPKParamName);
				

			// final steps
			cmd.CommandText = strSQL.ToString();
			cmd.CommandType = CommandType.Text;
			strSQL = null;
			return cmd;

		}
	

		/// <summary>
		/// Method creates a command capable of deleting as it bases on domain object's properties
		/// and mapping rules of the last.
		/// </summary>
		/// <param name="domainObj">domain object submitted for delete</param>
		/// <returns>prepared delete command</returns>
		public IDbCommand GetDeleteCommand(IDomainObject domainObj)
		{
			// Speed optimized by reducing GetProperty amounts
			// and using StringBuilder where possible
			SqlCommand cmd = new System.Data.SqlClient.SqlCommand();
			StringBuilder strSQL = new StringBuilder();
			MapperBase curMapper;
			PropertyMappingCollection curPropList;
			TableMapping curTableAttr;
			Prepare(domainObj, out curMapper, out curPropList, out curTableAttr);

			
			strSQL.AppendFormat("DELETE FROM {0} WHERE ", curTableAttr.TableName);

			object val;
			string strParamName="";
			

			foreach(PropertyMapping curProp in curPropList)
			{
				if(curProp.IsPK)
				{

					strParamName = string.Format("@val{0}", curProp.FieldName);
					val = curProp.PropertyInfo.GetValue(domainObj, null);
					strSQL.AppendFormat("{0}={1}",
						curProp.FieldName, strParamName);

					cmd.Parameters.Add(
						new SqlParameter(strParamName, val));


					// final steps
					cmd.CommandType = CommandType.Text;
					cmd.CommandText = strSQL.ToString();
					break;
				}
			}
			strSQL = null;
			return cmd;
		}
	

		/// <summary>
		/// Method creates a command capable of selection by PK field name & value.
		/// </summary>
		/// <param name="id">PK value</param>
		/// <param name="tableName">database table name</param>		
		/// <param name="PKFieldName">PK field name</param>
		/// <returns>prepared selection command</returns>
		public IDbCommand GetSelectCommand(object id, string tableName, string PKFieldName)
		{
			// Speed optimized by using StringBuilder and avoiding any reflection calls
			SqlCommand cmd = new System.Data.SqlClient.SqlCommand();
			StringBuilder strSQL = new StringBuilder();
			

			
			strSQL.AppendFormat("SELECT * FROM {0} WHERE ", tableName);

			string PKParamName="";			
			PKParamName = string.Format("@val{0}", PKFieldName );
			bool bNumericId = id.GetType() == typeof(int);
			strSQL.AppendFormat(bNumericId ? "{0}={1}": "{0}='{1}'", PKFieldName, bNumericId ? id : id.ToString().Replace("'", "''"));
			cmd.Parameters.Add(
				new SqlParameter(PKParamName, id));
				

			// final steps
			cmd.CommandType = CommandType.Text;
			cmd.CommandText = strSQL.ToString();		
			strSQL = null;
			return cmd;

		}
	

		/// <summary>
		/// Method creates a command capable of selecting list of records.
		/// </summary>
		/// <param name="tableName">database table name</param>		
		/// <returns>prepared selection command</returns>
		public IDbCommand GetSelectListCommand(string tableName)
		{
			// Speed optimized by using StringBuilder and avoiding any reflection calls
			SqlCommand cmd = new System.Data.SqlClient.SqlCommand();
			StringBuilder strSQL = new StringBuilder();
			

			
			strSQL.AppendFormat("SELECT * FROM {0}", tableName);


			// final steps
			cmd.CommandType = CommandType.Text;
			cmd.CommandText = strSQL.ToString();		
			strSQL = null;
			return cmd;

		}
	
		/// <summary>
		/// The method executes select command, filling data set with result values.
		/// </summary>
		/// <param name="conn">connection, currently used by provider</param>
		/// <param name="selectCmd">select command to be executed</param>
		/// <returns>result as a dataset reference</returns>
		public DataSet ExecuteDataset(IDbConnection conn, IDbCommand selectCmd)
		{
			
			long start_time = Environment.TickCount;
			bool bClose = false;
			bool bPostProcessing = this.handler.IsPostProcessingRequired( selectCmd.CommandText );
			
			// initialize new dataset
			DataSet ds = new DataSet();

			// open connection
			if (conn.State != ConnectionState.Open)
			{
				bClose = true;
				conn.Open();
			}

			// set command to execute on connection
			selectCmd.Connection = conn;			

			// initialize adapter to fill the dataset
			SqlDataAdapter adapter = new SqlDataAdapter((SqlCommand) selectCmd);
			try
			{
				// fill with data
				adapter.Fill(ds);

			}

			catch(Exception ex)
			{
				if(bClose) conn.Close();
				throw ex;
			}

			if(bClose) conn.Close();			
			adapter = null;


			if(bPostProcessing == true)
				OnPostProcess(ref ds);


			logCommand("ExecuteDataset", (SqlCommand) selectCmd, Environment.TickCount - start_time );




			// return result
			return ds;
		}

        /// <summary>
        /// The method executes select command, filling data set with result values.
        /// </summary>
        /// <param name="selectCmd">select command to be executed</param>
        /// <returns>result as a dataset reference</returns>
        public DataSet ExecuteDataset(IDbCommand selectCmd)
		{
			SqlConnection conn = Connection as SqlConnection;
			if(conn == null)
				conn = CreateConnection() as SqlConnection;
			return ExecuteDataset(conn, selectCmd);
		}


		/// <summary>
		/// The method executes non-select command which is to alter dataset and needs
		/// no records to be returned.
		/// </summary>
		/// <param name="conn">connection, currently used by provider</param>
		/// <param name="nqryCmd">update/delete/insert command to be executed</param>
		/// <returns>true, if execution is successful</returns>
		public bool ExecuteNonQuery(IDbConnection conn, IDbCommand nqryCmd)
		{
			// Optimized 03-04-18 for bugfix Attach()/Dettach() issue
			// The problem arises due to some weird behavior of ExecuteNonQuery method of the 
			// SQLServer provider - the command cannot be reattached to another connection after
			// it was used for command execution with the first one.
			// THIS BEHAVIOR IS INCORRECT and not even metioned in the MS documentation

			long start_time = Environment.TickCount;
			bool bClose = false;

			try
			{
				// open connection
				if (conn.State != ConnectionState.Open)
				{
					bClose = true;
					conn.Open();
				}

				// set command to execute on connection
				nqryCmd.Connection = conn;
				nqryCmd.ExecuteNonQuery();
				return true;
			}
			catch(Exception ex)
			{
				throw ex;
			}
			finally
			{
				if(bClose)
					conn.Close();			

				logCommand("ExecuteNonQuery", (SqlCommand) nqryCmd, Environment.TickCount - start_time);
			}
		}


		/// <summary>
		/// The method provides quick processing for overloaded method which invokes it
		/// substituting absent connection with this provider instance respective object.
		/// </summary>
		/// <param name="nqryCmd">update/delete/insert command to be executed</param>
		/// <returns>true, if execution is successful</returns>
		public bool ExecuteNonQuery(IDbCommand nqryCmd)
		{
			SqlConnection conn = Connection as SqlConnection;
			if(conn == null)
				conn = CreateConnection() as SqlConnection;
			bool bResult = ExecuteNonQuery(conn, nqryCmd);
			return bResult;

		}


		/// <summary>
		/// The method executes an adhoc command, which usually is a SELECT returning a
		/// single value.
		/// </summary>
		/// <param name="conn">connection, currently used by provider</param>
		/// <param name="sclrCmd">command to be executed</param>
		/// <returns>an object reference as the execution result</returns>
		public object ExecuteScalar(IDbConnection conn, IDbCommand sclrCmd)
		{
			// Optimized 03-04-18 for bugfix Attach()/Dettach() issue
			// The problem arises due to some weird behavior of ExecuteNonQuery method of the 
			// SQLServer provider - the command cannot be reattached to another connection after
			// it was used for command execution with the first one.
			// THIS BEHAVIOR IS INCORRECT and not even metioned in the MS documentation
			
			long start_time = Environment.TickCount;

			bool bClose = false;

			try
			{
				// open connection
				if (conn.State != ConnectionState.Open)
				{
					bClose = true;
					conn.Open();
				}

				// set command to execute on connection
				sclrCmd.Connection = conn;			
				object result = sclrCmd.ExecuteScalar();

				// return result
				return result;
			}
			catch(Exception ex)
			{
				throw ex;
			}
			finally
			{
				if(bClose) conn.Close();			

				logCommand("ExecuteScalar", (SqlCommand) sclrCmd, Environment.TickCount - start_time);
			}

		}



		/// <summary>
		/// The method provides quick processing for overloaded method which invokes it
		/// substituting absent connection with this provider instance respective object.
		/// </summary>
		/// <param name="sclrCmd">command to be executed</param>
		/// <returns>an object reference as the execution result</returns>
		public object ExecuteScalar(IDbCommand sclrCmd)
		{
			SqlConnection conn = Connection as SqlConnection;
			if(conn == null)
				conn = CreateConnection() as SqlConnection;
			object result = ExecuteScalar(conn, sclrCmd);
			return result;
		}


		/// <summary>
        /// The method isn't supported since SQL Server provider bases on IDENTITY behaviour, so that the last inserted PK
        /// value is returned from the database with the insert request.
		/// </summary>
		/// <returns>null reference</returns>
		public object GetLastIdentityValue(MapperBase mapper)
		{
			return null;
		}

		/// <summary>
		/// The read-only property specifies whether SQLDataProvider instance can be used to
		/// create complex queries for the target system
		/// </summary>
		public bool SupportsComplexQueries
		{
			get
			{
				return true;
			}
		}

		/// <summary>
		/// The method creates a command capable of selection of a single item supplemented with all the items
		/// pointed by domain object reference type properties
		/// </summary>
		/// <param name="obj">domain object</param>
		/// <param name="onParseReferenceCallback">a callback handler summoned for each reference attribute</param>
		/// <returns>prepared select command</returns>
		public IDbCommand GetObjectCardCommand(IDomainObject obj, ObjectCardCommandCreatedDelegate onParseReferenceCallback)
		{
			MapperBase curMapper = MapperRegistry.GetMapper(obj.GetType());
			PropertyMappingCollection curPropList = MapperHelper.GetPropertyMapping(ref obj);
			System.Text.StringBuilder strSQL = new System.Text.StringBuilder();
			object[] curParams = new object[0];
			// This avoids usage of redundant reflection op due to direct type conversion
			// by compiler.
			SqlCommand sc = (SqlCommand)GetSelectCommand(obj.ID, curMapper.TableName, curMapper.PKName);
			
			string curSql = sc.CommandText;
			strSQL.Append(curSql);
			foreach(PropertyMapping curProp in curPropList)
			{
				object[] fkMappings = curProp.PropertyInfo.GetCustomAttributes(typeof(ForeignKeyMapping), true);
				string strForeignSQL = string.Empty;

				if(fkMappings!=null && fkMappings.Length>0)
				{
					ForeignKeyMapping fkm = (ForeignKeyMapping)fkMappings[0];
					strForeignSQL= "SELECT * FROM "+fkm.ForeignTable;
					
					// And if handler is attached, let it process the command
					if(onParseReferenceCallback!=null)
					{
						ObjectCardCommandCreatedEventArgs cmdArgs = new ObjectCardCommandCreatedEventArgs(curProp, strForeignSQL, null);
						onParseReferenceCallback(this, cmdArgs);

						if(cmdArgs.Parameters.Length>0)
						{
							object[] newParams=null;
							if(curParams.Length==0)
								newParams = cmdArgs.Parameters;
							else
							{
								newParams = new object[curParams.Length+cmdArgs.Parameters.Length];
								curParams.CopyTo(newParams, 0);
								cmdArgs.Parameters.CopyTo(newParams, curParams.Length);
							}
							curParams = newParams;
						
						}

						strSQL.AppendFormat(";{0}", cmdArgs.CommandText);
					}
					else
						strSQL.AppendFormat(";SELECT * FROM {0}", fkm.ForeignTable);
				}
			}

			SqlCommand cmd = (SqlCommand) GetGenericCommand(strSQL.ToString(), curParams);

			return cmd;
		}

		/// <summary>
		/// Method tries to create a connection suitable for MSSql server
		/// basing on the (parsed at package initialization time) connection 
		/// string from host application's configuration file.
		/// </summary>
		/// <returns>a connection to be used by the provider instance</returns>
		public IDbConnection CreateConnection()
		{
			return new SqlConnection(Configuration.ConnectionString);
		}

		/// <summary>
		/// Method opens the connection if needed and begins a transaction on it.
		/// </summary>
		/// <returns>a transaction pointer</returns>
		public IDbTransaction CreateTransaction(IDbConnection currentConn)
		{
			if (currentConn.State != ConnectionState.Open)
				currentConn.Open();

			return currentConn.BeginTransaction();
		}
		#endregion IDataProvider methods

		/// <summary>
		/// Read-only property returning last transaction instance currently used by the provider
		/// </summary>
		public IDbTransaction Transaction
		{
			get
			{
				LocalDataStoreSlot transSlot = Context.GetNamedDataSlot(transSlotName);
				if(transSlot!=null)
					return Context.GetData( transSlot ) as IDbTransaction;
				else
					return null;
				
			}
		}

		/// <summary>
		/// Read-only property returning last connection instance currently used by the provider
		/// </summary>
		public IDbConnection Connection
		{
			get
			{
				LocalDataStoreSlot connSlot = Context.GetNamedDataSlot(connSlotName);
				if(connSlot!=null)
					return Context.GetData( connSlot ) as IDbConnection;
				else
					return null;
			}
		}

		/// <summary>
		/// The read-only property returns current System.Runtime.Remoting.Contexts
		/// context.
		/// </summary>
		public Context CurrentContext
		{
			get
			{
				return System.Threading.Thread.CurrentContext;
			}
		}

		/// <summary>
		/// The method allows providers to set up profiling (logging) for the performance
		/// ristriction purposes
		/// </summary>
		/// <param name="logStorage">a storage to store all the results for the later analysis</param>
		/// <param name="enable">a bool switch</param>
		public void RequestLogging(SqlCommandLog logStorage, bool enable)
		{
			this._loggingEnabled = enable;
			this._logStorage = logStorage;
		}

		/// <summary>
		/// Returns currently associated command log
		/// </summary>
		/// <returns>Command log</returns>
		public SqlCommandLog GetLog()
		{
			return this._logStorage;
		}

		/// <summary>
		/// Internal method responsible for logging individual command performance 
		/// for the external profiling facilities.
		/// </summary>
		/// <param name="category">current log category</param>
		/// <param name="command">command which's performance is to be logged</param>
		/// <param name="time">command execution time</param>
		private void logCommand(string category, SqlCommand command, long time)
		{
			if(this._loggingEnabled == false) return;

			SqlLogEntry entry = new SqlLogEntry();
			entry.Category = category;
			entry.CommandText = command.CommandText;
			entry.ApproxTime = time;
			foreach(SqlParameter param in command.Parameters)
				entry.ParameterValues += string.Format("Name: {0}, value: {1}\n", param.ParameterName, param.Value);


			if(_logStorage != null)
				lock(_logStorage.Log.SyncRoot)
					_logStorage.Log.Add(entry);

		}

		/// <summary>
		/// Adds a single entry to the currently accosiated log
		/// </summary>
		/// <param name="e">Entry to be added</param>
		public void AddLog(SqlLogEntry e)
		{
			if(_logStorage != null)
				lock(_logStorage.Log.SyncRoot)
					_logStorage.Log.Add(e);
		}

		/// <summary>
		/// Method creates and fills a proper SQlCommand object to add the
		/// single field to the storage.
		/// </summary>
		/// <param name="field">Field description</param>
		/// <returns>SQL command object</returns>
		public IDbCommand GetAddFieldCommand(FieldDesc field)
		{
			SqlCommand cmd = new SqlCommand();
			
			string strCommand = "ALTER TABLE "+ field.TableName + " ADD " + field.FieldName;
			
			switch(field.DataType)
			{
				case DataTypeEnum.Number:
					strCommand += " DECIMAL(10,2)";
					break;

				case DataTypeEnum.DateTime:
					strCommand += " DATETIME";
					break;

				case DataTypeEnum.Text:
					strCommand += " NVARCHAR(50)";			
					break;

				case DataTypeEnum.Bool:
					strCommand += " BIT";
					break;

				default:
					throw new SolvetixException("Can't create field of type "+field.DataType.ToString());
			}

			cmd.CommandText = strCommand;
			cmd.CommandType = CommandType.Text;
			return cmd;
		}

		
		/// <summary>
		/// Method creates and fills a proper SQlCommand object to notify
		/// storage about existing field drop.
		/// </summary>
		/// <param name="field">Field description</param>
		/// <returns>SQL command object</returns>
		public IDbCommand GetDeleteFieldCommand(FieldDesc field)
		{
			SqlCommand cmd = new SqlCommand();
			string strCommand = "ALTER TABLE "+ field.TableName + " DROP COLUMN " + field.FieldName;
			cmd.CommandText = strCommand;
			cmd.CommandType = CommandType.Text;
			return cmd;

		}


	}
}

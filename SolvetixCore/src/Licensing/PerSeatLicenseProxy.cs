/*
 * Proxy that enforces a row limit read from the license file. When it is built, it verifies the
 * license and reads the limit and the licensed table name. For each call whose method name
 * contains executedataset, it runs the call and throws if the query read from the licensed table
 * and the first result table has more rows than allowed. All other calls go straight to the base
 * proxy.
 */
using System;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Proxies;
using System.Runtime.Remoting.Contexts;
using System.Runtime.Remoting.Messaging;
using System.Data;
using System.Reflection;

namespace Solvetix.Core.Licensing
{
	public class PerSeatLicenseProxy : Solvetix.Core.SolvetixProxy
	{		
		#region Private Members
		LicenseFile licFile = null;
		int maxRowCount = 0;
		string tableName = string.Empty;

		#endregion

		#region Constructors

		public PerSeatLicenseProxy(Type serverType) : base (serverType)
		{
			string path = Configuration.FileHelper.GetFilePath("Solvetix.1.config"); //path of the license file

			licFile = new LicenseFile();
			licFile.LicenseLocation = path;

			//Instantiate access object
			try 
			{
				// The result of Check is not tested. If Check fails, GetProperty returns an empty
				// string and Convert.ToInt32 throws, which leads to the exception below.
				licFile.Check();
				maxRowCount = Convert.ToInt32(licFile.GetProperty("rowcount"));
				tableName = licFile.GetProperty("table");
			}
			catch (Exception) 
			{
				// Any failure, such as a missing file or a bad key, becomes this one exception
				// without the inner exception.
				throw new SolvetixException("Error loading one of the Solvetix configuration files");	
			}
		}

		#endregion End Constructors

		#region Private Methods

		private IDbCommand GetCommand(IMethodCallMessage msg)
		{
			foreach (object arg in msg.InArgs)
			{
				// The first IDbCommand among the input arguments is used; if there is none, the
				// result is null.
				if (arg is System.Data.IDbCommand) return arg as System.Data.IDbCommand;
			}
			return null;
		}

		private string GetTable(System.Data.IDbCommand selCmd)
		{
			//check to see if this is a select command		
			string comm = selCmd.CommandText;
			string strTable = string.Empty;
			// For "SELECT * FROM Orders WHERE x=?", i points at FROM and the scan from i+5 stops
			// at the space after Orders, so Orders is returned. The match is case-sensitive, and
			// text without FROM gives an empty string.
			int i = comm.IndexOf("FROM");
			int i1 = comm.Length;
			if (i != -1)
			{
				for (int j = i+5; j < comm.Length; j++)
					if (comm[j] == ' ')
					{
						i1 = j;
						break;
					}
				return comm.Substring(i+5, i1-i-5).Trim();
			}
			return string.Empty;
		}

		#endregion
		#region Invoke

		public override IMessage Invoke(IMessage msg)
		{
			//check for the command being executed
			IMethodCallMessage callMsg = msg as IMethodCallMessage;
			if (callMsg == null) return base.Invoke(msg); //if not a method call, then do base proxy processing
			System.Diagnostics.Trace.WriteLine(callMsg.MethodName);
			// Only methods whose lower-cased name contains executedataset are checked.
			if (callMsg.MethodName.ToLower().IndexOf("executedataset") == -1) return base.Invoke(callMsg);		
			
			// A checked call must carry an IDbCommand argument, because GetTable reads its
			// CommandText.
			IDbCommand cmd = GetCommand(callMsg);
			string table = GetTable(cmd);

			// The real call runs first, so the limit is applied to the rows it actually returned.
			IMethodReturnMessage mssage = base.Invoke(msg) as IMethodReturnMessage;
			if (mssage == null) return msg;
			
			if (table == this.tableName)
			{
				DataSet ds = (DataSet)mssage.ReturnValue;
				DataTable dt = ds.Tables[0];
				// For example, with rowcount 50 a result of 51 rows throws and 50 rows pass.
				if (dt.Rows.Count > maxRowCount) throw new InvalidRowCountPolicyException(tableName, maxRowCount);
				return mssage;
			}
			return mssage;			
		}

		#endregion
		
	}
}

using System;
using System.Runtime.Remoting.Proxies;
using System.Runtime.Remoting.Contexts;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Activation;
using System.Data;
using Solvetix.Core;
using Solvetix.Business.Attributes;

namespace Solvetix.Business.Interception
{
	/// <summary>
	/// Represents an intercepted class with support for transaction management
	/// </summary>
	internal class TransactionProxy : SolvetixProxy
	{
		private const string connSlotName = "_connection";
		private const string transSlotName = "_transaction";
		/// <summary>
		/// Gets the represented instance
		/// </summary>
		public Operation RepresentedObject
		{
			get { return GetUnwrappedServer() as Operation; }
		}

		/// <summary>
		/// Instantate a transaction proxy
		/// </summary>
		/// <param name="serverType">Type to proxy</param>
		public TransactionProxy(Type serverType) : base(serverType) 
		{
		}

		private IMessage _result = null;
		private IMessage _executeMessage = null;

		/// <summary>
		/// Internal invoke, executes within another context
		/// </summary>
		private void InvokeInternal()
		{
			if (_executeMessage != null)
				_result = base.Invoke(_executeMessage);
		}

		/// <summary>
		/// Invokes current call
		/// </summary>
		/// <param name="msg">Message to invoke</param>
		/// <returns>Return message</returns>
		public override IMessage Invoke(IMessage msg) 
		{
			IDbConnection cnn = null;
			IDbTransaction tx = null;

			IMessage result = null;
			// Constructor calls pass straight through, so only ordinary method calls are wrapped
			// in a transaction.
			if (msg is IMethodCallMessage && !(msg is IConstructionCallMessage))
			{
				IMethodCallMessage imsg = msg as IMethodCallMessage;
				// Null when the method has no TransactionModeAttribute; that case is handled like
				// RequiresNew.
				TransactionModeAttribute mode = (TransactionModeAttribute)
					Attribute.GetCustomAttribute(imsg.MethodBase, typeof(TransactionModeAttribute));

				// Named slots are process-wide, so every proxied call looks in the same two slots
				// for its connection and transaction.
				LocalDataStoreSlot connSlot = Context.GetNamedDataSlot(connSlotName);
				LocalDataStoreSlot tranSlot = Context.GetNamedDataSlot(transSlotName);

				// try find connection to reuse
				if (connSlot != null)
					cnn = Context.GetData(connSlot) as IDbConnection;

				// create a new one
				if (cnn == null)
				{
					cnn = Configuration.Provider.CreateConnection();
					Context.SetData(connSlot, cnn);
				}

				IDbTransaction outerTx = Configuration.Provider.Transaction;
				if (mode == null)
					tx = Configuration.Provider.CreateTransaction(cnn);
				else
				{
					switch (mode.Mode)
					{
						// A fresh transaction is opened on the context connection even when one
						// already exists.
						case TransactionOption.RequiresNew:
							tx = Configuration.Provider.CreateTransaction(cnn);
							break;
						case TransactionOption.Required:
							// Reuses whatever transaction the provider currently holds and opens
							// one only when there is none.
							tx = Configuration.Provider.Transaction;
							// it's cached, or new instance requested
							if (tx == null)
								tx = Configuration.Provider.CreateTransaction(cnn);

							break;
						case TransactionOption.Supported:
							// Never opens a transaction; the call fails before the method runs
							// when none is held by the provider.
							tx = Configuration.Provider.Transaction;
							if (tx == null)
								throw new TransactionNotAvailableException();
							break;
					}
				}

				// Publishes the chosen transaction so code running inside the call can find it
				// through the context slot.
				Context.SetData(tranSlot, tx);

				try
				{
					System.Diagnostics.Trace.WriteLine("ctxid " + base.Context.ContextID.ToString(),"TransProxy");
					// The message is passed through a field because the cross-context delegate
					// takes no arguments; InvokeInternal writes its reply to _result.
					_executeMessage = msg;
					Configuration.Provider.CurrentContext.DoCallBack(new CrossContextDelegate(InvokeInternal));
					result = _result;
					ReturnMessage retMsg = result as ReturnMessage;
					// A failure inside the method comes back inside the return message, so it is
					// rethrown here to reach the rollback below.
					if (retMsg.Exception != null) throw retMsg.Exception; // throw ex
				}
				catch
				{
					// Rolls back the transaction the provider currently holds, then rethrows the
					// original exception unchanged.
					Configuration.Provider.Transaction.Rollback();
					throw;
				}

				// Commit, dispose and close run only after the call succeeded, and only when this
				// call opened the transaction.
				if (tx != outerTx)
				{
					Configuration.Provider.Transaction.Commit();
					Configuration.Provider.Transaction.Dispose();
					if (cnn.State == ConnectionState.Open)
						cnn.Close();
				}
			}
			else
			{
				result = base.Invoke(msg);
			}
			return result;
		}
	}
}

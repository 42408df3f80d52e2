using System;
using Solvetix.Core;
using Solvetix.Core.Attributes;
using System.Runtime.Remoting.Proxies;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Activation;

namespace Solvetix.Business.Interception
{
	/// <summary>
	/// Specifies that this class can make use of transaction handling.
	/// </summary>
	[AttributeUsage(AttributeTargets.Class, Inherited = true)]
	internal class TransactionalAttribute : SolvetixProxyAttribute
	{
		/// <summary>
		/// Creates instance
		/// </summary>
		/// <param name="serverType">Server</param>
		/// <returns>Transaction proxy</returns>
		public override System.MarshalByRefObject CreateInstance(Type serverType)
		{
			// Types configured for remoting keep the base activation, so only locally created
			// instances are wrapped in a transaction proxy.
			if (RemotingConfiguration.IsWellKnownClientType(serverType) != null ||
				RemotingConfiguration.IsRemotelyActivatedClientType(serverType) != null)
				return base.CreateInstance(serverType);

			// Callers receive the transparent proxy, never the raw object, so every method call
			// passes through TransactionProxy.Invoke.
			return (MarshalByRefObject)new TransactionProxy(serverType).GetTransparentProxy();
		}
	}
}

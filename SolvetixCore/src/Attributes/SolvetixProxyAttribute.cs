/*
 * Attribute that routes construction of the marked class through a SolvetixProxy, so calls on the
 * new object pass through that proxy's attribute-based interception.
 */
using System;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Proxies;

namespace Solvetix.Core.Attributes
{
	[AttributeUsage(AttributeTargets.Class)]
	public class SolvetixProxyAttribute : ProxyAttribute
	{
		public override MarshalByRefObject CreateInstance(Type serverType)
		{
			// Types set up for remoting as well-known or remotely activated keep the standard
			// proxy from the base attribute.
			if (RemotingConfiguration.IsWellKnownClientType(serverType) != null ||
				RemotingConfiguration.IsRemotelyActivatedClientType(serverType) != null)
				return base.CreateInstance(serverType);

			SolvetixProxy proxy = new SolvetixProxy(serverType);
			return (MarshalByRefObject) proxy.GetTransparentProxy();
		}
	}
}

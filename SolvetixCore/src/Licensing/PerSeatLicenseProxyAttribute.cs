/*
 * Attribute that wraps instances of the marked class in a PerSeatLicenseProxy. This applies both
 * to local construction through CreateInstance and to proxies built from an ObjRef through
 * CreateProxy.
 */
using System;
using System.Runtime.Remoting.Proxies;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Contexts;

namespace Solvetix.Core.Licensing
{
	[AttributeUsage(AttributeTargets.Class)]
	public class PerSeatLicenseProxyAttribute : ProxyAttribute
	{
		public PerSeatLicenseProxyAttribute()
		{
		}

		public override MarshalByRefObject CreateInstance(Type serverType)
		{
			object inst = base.CreateInstance(serverType);
			PerSeatLicenseProxy proxy = new PerSeatLicenseProxy(serverType);
			return (MarshalByRefObject) proxy.GetTransparentProxy();
		}

		public override RealProxy CreateProxy(ObjRef objRef, Type serverType, object serverObject, Context serverContext)
		{
			PerSeatLicenseProxy proxy = new PerSeatLicenseProxy(serverType);

			// When a server context is given, it is attached as stub data. Without one, the type
			// must be marshal-by-reference or a RemotingException is thrown.
			if (serverContext != null) RealProxy.SetStubData(proxy, serverContext); 
			if (serverType.IsMarshalByRef == false && serverContext == null) 
				throw new RemotingException("Bad Type for CreateProxy");
			return proxy;
		}
	}
}

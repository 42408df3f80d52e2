/*
 * Declares a handler for intercepted calls: it takes the remoting call message and an attribute
 * and produces a result, then wraps that result in a reply message. Both methods take the target
 * by ref, so an implementation can reassign it. Mode gives the sink's timing.
 */
using System;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Messaging;
using Solvetix.Core.Interfaces;

namespace Solvetix.Core.Interception
{
	public interface IInterceptionSink
	{
		void ProcessMethodCall( ref object thisObject, IMethodCallMessage methodCall,
			Attribute descriptor, out object result );
		IMessage CreateReturnMessage( ref object thisObject, IMethodCallMessage MethodCall, Object result );

		InterceptionMode Mode { get; }
	}
}

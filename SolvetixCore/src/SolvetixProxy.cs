/*
 * Real proxy that runs each call on its object inside a private frozen context and routes method
 * calls through attribute-based interception. Invoke wraps the message in an ObjectCall. For
 * construction messages, the ObjectCall initializes the server object. For other calls, it finds
 * attributes on the method or property getter that implement IInterceptionSink and runs them
 * before, after or instead of the real call. The reply stored on the ObjectCall is what Invoke
 * returns.
 */
using System;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Proxies;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Contexts;
using System.Runtime.Remoting.Activation;
using System.Reflection;

namespace Solvetix.Core
{
	public class SolvetixProxy : RealProxy
	{
		private Context _innerContext;


		public Context Context
		{
			get {return _innerContext;}
		}


		public virtual PersistentObjectBase RepresentedObject
		{
			get {return null;}
		}

		public SolvetixProxy(Type serverType) : base(serverType)
		{
			//create the special context for this proxy					
			_innerContext = new Context();
			// Freezing the context stops context properties from being added or removed
			// afterwards.
			_innerContext.Freeze();
		}


		public override IMessage Invoke(IMessage msg)
		{
			SolvetixProxy.ObjectCall objectCall = new SolvetixProxy.ObjectCall(this, msg);
			System.Diagnostics.Trace.WriteLine("Begin: {0}", (string)msg.Properties["__MethodName"]);
			
			// Construction must go through InitializeServerObject so that the real object is
			// created behind this proxy.
			if (msg is IConstructionCallMessage)
				//call the object construction in the special context
				_innerContext.DoCallBack(new CrossContextDelegate(objectCall.Initialize));
			else
				//call the method in the special context
				_innerContext.DoCallBack(new CrossContextDelegate(objectCall.Execute)); 

			System.Diagnostics.Trace.WriteLine("End: {0}", (string)msg.Properties["__MethodName"]);
			return objectCall._returnMessage;
		}
		/// <summary>
		/// Carries one call into the context callback, which takes no arguments, and brings the
		/// reply back in _returnMessage.
		/// </summary>
		internal class ObjectCall
		{
			internal SolvetixProxy _proxy;
			internal IMessage _callMessage;
			internal IMessage _returnMessage;

			public ObjectCall(SolvetixProxy proxy, IMessage callMessage)
			{
				_proxy = proxy;
				_callMessage = callMessage;
			}

			public void Initialize()
			{
				_returnMessage = _proxy.InitializeServerObject((IConstructionCallMessage)_callMessage);
			}

			private IMessage DoExecute(IMethodCallMessage methodCall)
			{
				// ExecuteMessage dispatches the call to the object behind this proxy's transparent
				// proxy.
				return RemotingServices.ExecuteMessage((MarshalByRefObject) _proxy.GetTransparentProxy(), methodCall);
			}


			public void Execute()
			{
				IMethodCallMessage methodCall = (IMethodCallMessage)_callMessage;
				MethodInfo methodInfo = (MethodInfo)MethodBase.GetMethodFromHandle(methodCall.MethodBase.MethodHandle);

				Type tp = methodInfo.DeclaringType;

				
				object[] customAttributes = new object[0];
				MemberInfo mbrInfo = null;
				//get method information
				if (methodInfo.IsSpecialName == false)
				{
					mbrInfo = methodInfo;
					customAttributes = Attribute.GetCustomAttributes(mbrInfo);
				}
				else
				{
					// Special-name methods whose name contains get_ are matched to the property
					// named after the first underscore; for example, get_Total gives Total. A
					// getter whose property has no attributes runs directly. Other special-name
					// methods, such as setters, collect no attributes and reach the direct call at
					// the end.
					if (methodInfo.Name.IndexOf("get_") != -1)
					{
					
						string name = string.Empty;
						int index = methodInfo.Name.IndexOf("_", 0)+1;
						name = methodInfo.Name.Substring(index, methodInfo.Name.Length-index);
						System.Diagnostics.Trace.WriteLine(name);

						mbrInfo = tp.GetProperty(name);
						customAttributes = Attribute.GetCustomAttributes(mbrInfo);
						if (customAttributes.Length == 0)
						{
							_returnMessage = DoExecute(methodCall);
							return;
						}
					}
					else 
						mbrInfo = methodInfo;
					
				}
				
				//get attributes on method for interception
				
				foreach (Attribute a in customAttributes) 
				{
					// Only attributes that implement IInterceptionSink take part, and all others
					// are skipped.
					System.Type[] interfaces = a.GetType().GetInterfaces();
					foreach (Type type in interfaces)
					{
						if (type == typeof(Solvetix.Core.Interception.IInterceptionSink))
						{
							Solvetix.Core.Interception.IInterceptionSink sink = a as Solvetix.Core.Interception.IInterceptionSink;
							object returnObject, obj1;
							// RepresentedObject is null in this class, so sinks receive null
							// unless a subclass overrides it.
							obj1 = _proxy.RepresentedObject;
							switch(sink.Mode)
							{
								// Before: the sink runs first, then the real call's reply is used.
								case Solvetix.Core.Interception.InterceptionMode.Before:
									//call the intercepting object passing parameters and method information
									sink.ProcessMethodCall(ref obj1, methodCall, a, out returnObject);
									
									//pass the same call to the target object
									_returnMessage = DoExecute(methodCall);
									break;
								// After: the sink runs once the target has returned, and its
								// returnObject is not used.
								case Solvetix.Core.Interception.InterceptionMode.After:
									//pass the same call to the target object
									_returnMessage = DoExecute(methodCall);
									
									//call the intercepting object passing parameters and method information
									sink.ProcessMethodCall(ref obj1, methodCall, a, out returnObject);
									break;
								// Instead: the target is not called, and the sink builds the reply
								// from its returnObject.
								case Solvetix.Core.Interception.InterceptionMode.Instead:
									//call the intercepting object passing parameters and method information
									sink.ProcessMethodCall(ref obj1, methodCall, a, out returnObject);
									_returnMessage = sink.CreateReturnMessage(ref obj1, methodCall, returnObject);
									break;
							}
						}
					}
				}
				// If no sink produced a reply, the call runs directly. When several Before or
				// After sinks apply, each one runs the target again and the last reply wins.
				if (_returnMessage == null) _returnMessage = DoExecute(methodCall);
			}
		}
	}
}

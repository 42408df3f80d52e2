using System;
using Solvetix.Business;
using Solvetix.Business.Interception;
using Solvetix.Core;

namespace Solvetix.Business
{
	/// <summary>
	/// Base class for all business classes (providing custom methods that trigger from proxies)
	/// </summary>
	[Transactional]
	public abstract class Operation : ContextBoundObject
	{
		/// <summary>
		/// Creates an operation with the given name
		/// </summary>
		/// <param name="operName">The operation name to set it to</param>
		public Operation(string operName) 
		{
			// The name is fixed at construction; the class exposes no setter, so it can only be
			// changed by overriding Name.
			_Name = operName;
		}

		private string _Name;
		/// <summary>
		/// Gets the name of this runtime operation instance
		/// </summary>
		public virtual string Name
		{
			get { return _Name; }
		}
	}
}

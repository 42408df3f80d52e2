/*
 * Repeatable class attribute that declares a reference loaded by DataCommandLoader. The command is
 * named by type, and its parameters come from a named method on the owner.
 */
using System;

namespace Solvetix.Core.Mapping
{
	[AttributeUsage(AttributeTargets.Class, AllowMultiple=true)]
	public class DataCommandReference : Solvetix.Core.Mapping.ReferenceDescription
	{
		public DataCommandReference(Type refType, string refName, string commandName, string getParamsDelegateName)
			: base("", "", "", refType, refName, commandName, getParamsDelegateName, typeof(Solvetix.Core.Data.DataCommandLoader))
		{
		}

		/// <summary>
		/// Clone rebuilds the reference from the four constructor values, so the copy keeps
		/// DataCommandLoader as its loader.
		/// </summary>
		public override object Clone()
		{
			DataCommandReference dcf = new DataCommandReference(this.ReferenceType, this.Name, this.DataCommandName, this.GetParamsDelegateName);
			return dcf;
		}

	}
}

/*
 * Shorthand field mapping that marks its column as read-only and not a primary key.
 */
using System;

namespace Solvetix.Core.Attributes
{
	[AttributeUsage(AttributeTargets.Property,Inherited=false, AllowMultiple=false)]
	public class ReadonlyFieldMapping : FieldMapping
	{
		public ReadonlyFieldMapping(string strField) : base(strField, false, true)
		{
		}
	}
}

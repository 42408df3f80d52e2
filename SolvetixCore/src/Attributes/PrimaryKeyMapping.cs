/*
 * Shorthand field mapping that marks its column as primary key and not read-only.
 */
using System;

namespace Solvetix.Core.Attributes
{
	[AttributeUsage(AttributeTargets.Property,Inherited=false, AllowMultiple=false)]
	public class PrimaryKeyMapping : FieldMapping
	{
		public PrimaryKeyMapping(string strField) : base(strField, true, false)
		{
		}
	}

}

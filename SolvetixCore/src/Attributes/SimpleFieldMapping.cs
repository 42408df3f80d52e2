/*
 * Field mapping for an ordinary column that is neither key nor read-only.
 */
using System;

namespace Solvetix.Core.Attributes
{
	[AttributeUsage(AttributeTargets.Property,Inherited=false, AllowMultiple=false)]
	public class SimpleFieldMapping : FieldMapping
	{
		public SimpleFieldMapping(string strField) : base(strField, false, false)
		{
		}

		/// <summary>
		/// Each overload that takes a nil value makes the mapping nillable and stores that int,
		/// decimal, DateTime or string as NilValue.
		/// </summary>
		public SimpleFieldMapping(string strField, int nilValue) : base(strField, true, nilValue)
		{
		}

		public SimpleFieldMapping(string strField, decimal nilValue) : base(strField, true, nilValue)
		{
		}

		public SimpleFieldMapping(string strField, System.DateTime nilValue) : base(strField, true, nilValue)
		{
		}

		public SimpleFieldMapping(string strField, String nilValue) : base(strField, true, nilValue)
		{
		}
	}
}

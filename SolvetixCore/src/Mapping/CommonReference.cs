/*
 * Repeatable class attribute that declares a reference loaded by CommonReferenceLoader. Only the
 * referenced type, the name and an optional foreign key column are set, and every other descriptor
 * value stays empty.
 */
using System;

namespace Solvetix.Core.Mapping
{
	[AttributeUsage(AttributeTargets.Class, AllowMultiple=true)]
	public class CommonReference : Solvetix.Core.Mapping.ReferenceDescription
	{
		public CommonReference(Type refType, string refName, string fkField)
			: base("", fkField, "", refType, refName, "", "", typeof(Solvetix.Core.Data.CommonReferenceLoader))
		{
		}

		public CommonReference(Type refType, string refName)
			: base("", "", "", refType, refName, "", "", typeof(Solvetix.Core.Data.CommonReferenceLoader))
		{
		}
	}
}

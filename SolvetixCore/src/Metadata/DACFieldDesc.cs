/*
 * Maps FieldDesc objects to the MD_Fields table, keyed by FieldID, so the inherited filtered
 * queries work on field descriptions. It also adds or deletes a field through commands that
 * Provider builds from a FieldDesc.
 */
using System.Data;

using Solvetix.Core.Criteria;
using Solvetix.Core.Mapping;
using Solvetix.Core.Interfaces;

namespace Solvetix.Core.Metadata 
{
	public class DACFieldDesc : SimpleDAC
	{
		public DACFieldDesc () : base() { }

		#region Overrides

		public override string PersistentType {
			get { return typeof (FieldDesc).FullName; }
		}

		public override string TableName {
			get { return "MD_Fields"; }
		}

		public override string PKName {
			get { return "FieldID"; }
		}
		#endregion

		#region Add new field
		public bool AddField(FieldDesc field)
		{
			IDbCommand cmd = Provider.GetAddFieldCommand(field);
			// The success flag comes straight from Provider.ExecuteNonQuery.
			return Provider.ExecuteNonQuery(cmd);
        }
		#endregion

		#region Delete field

		public bool DeleteField(FieldDesc field)
		{
			IDbCommand cmd = Provider.GetDeleteFieldCommand(field);
			return Provider.ExecuteNonQuery(cmd);
		}

		#endregion
	}
}

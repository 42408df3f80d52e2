using System;

namespace ZalteRex.DWizard.Database
{
	/// <summary>
	/// Default values used by the database installer
	/// </summary>
	public interface IDbDefValues
	{
		/// <summary>
		/// Date value used as a default by the database installer.
		/// </summary>
		DateTime OldProjectsCreationDate{get; set;}
	}
}

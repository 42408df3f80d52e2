using System;

namespace ZalteRex.DWizard
{
	internal partial class Selection
	{
		public static event EventHandler AttachmentModeChanged;
		public static event EventHandler AttachToDbEnabledChanged;

		private static bool attachToDbEnabled = true;
		/// <summary>
		/// Whether attachments may be kept in the database; the attachment page follows changes.
		/// </summary>
		public static bool AttachToDbEnabled
		{
			get { return attachToDbEnabled; }
			set
			{
				attachToDbEnabled = value;
				if (AttachToDbEnabledChanged != null)
					AttachToDbEnabledChanged(null, EventArgs.Empty);
			}
		}
	}
}

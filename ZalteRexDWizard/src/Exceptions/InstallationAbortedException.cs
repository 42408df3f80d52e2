/*
 * Exception that ends an installation; ShowMessage is true when it was built with a message and
 * false when built without one.
 */
using System;

namespace ZalteRex.DWizard.Exceptions
{
	public class InstallationAbortedException : Exception
	{
        private bool showMessage = true;
		public InstallationAbortedException(string message)
			:base(message)
		{
            showMessage = true;
		}
		public InstallationAbortedException()
		{
            showMessage = false;
		}

        public bool ShowMessage
        {
            get { return showMessage; }
        }
	}
}

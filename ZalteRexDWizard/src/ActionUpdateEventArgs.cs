/*
 * Carries progress details for one installer action to event handlers. The description is fixed at
 * construction, while the action number, file-update flag and file count can be changed afterward
 * by the raiser or by handlers.
 */
using System;

namespace ZalteRex.DWizard
{
	public class ActionUpdateEventArgs : EventArgs
	{
		private readonly string _descr;
		private int _actionNumber;
        private bool _isFileUpdate;
        private int _numberOfFiles;

	    /// <summary>
	    /// Leaves Description null and the numeric values zero. The two-argument constructor runs
	    /// this one first and then fills in the description and number.
	    /// </summary>
	    public ActionUpdateEventArgs()
	    {
	    }


		/// <param name="currentAction"></param>
		/// <param name="actionNumber"></param>
		public ActionUpdateEventArgs(string currentAction, int actionNumber) : this()
		{

			_descr = currentAction;
			_actionNumber = actionNumber;
		}


		public string Description
		{
			get { return _descr; }
		}


		public int ActionNumber
		{
			get { return _actionNumber; }
			set { _actionNumber = value; }
		}

        public bool IsFileUpdate
        {
            get { return _isFileUpdate; }
            set { _isFileUpdate = value; }
        }

        public int FileCount
        {
            get { return _numberOfFiles; }
            set { _numberOfFiles = value; }
        }
	}
}

/*
 * Base for named data commands. A caller sets Params, calls Execute, then reads Output and
 * Success. Execute only raises OnExecute, so a subscribed handler must do the work and report back
 * through SetOutput and SetExecutionResult.
 */
namespace Solvetix.Core.Data
{
	public abstract class SQLDataCommand
	{
		#region Child Namespaces

		public delegate void CommandExecutionEventHandler();

		#endregion

		#region Private Members

		private bool _Success;

		private object _Output = null;

		private object[] _Params = null;

		private string _Name;

		private CommandExecutionEventHandler CommandExecution;

		#endregion

		#region Public Properties

		public object Output
		{
			get {return _Output;}
			set {_Output = value;}
		}

		public object[] Params
		{
			get {return _Params;}
			set {_Params = value;}
		}

		public void SetOutput(object value)
		{
			_Output = value;
		}

		public IDataProvider Provider 
		{
			get {return Configuration.Provider;}
		}

		public bool Success
		{
			get {return _Success;}
		}

		public void SetExecutionResult(bool value)
		{
			_Success = value;
		}

		public string Name
		{
			get {return _Name;}
		}

		#endregion
		public event CommandExecutionEventHandler OnExecute
		{
			// The accessors are synchronized, so adding and removing handlers lock the instance.
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			add {CommandExecution += value;}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			remove {CommandExecution -= value;}
		}

		public SQLDataCommand(string commandName)
		{
			_Name = commandName;
		}	

		public void Execute()
		{
			System.Diagnostics.Trace.WriteLine(string.Concat("Executing SqlDataCommand: ", Name));
			// The delegate is invoked directly, so at least one OnExecute handler must be
			// subscribed before Execute is called.
			CommandExecution();
		}
	}
}

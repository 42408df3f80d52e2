/*
 * Describes one named reference from a class to objects of another type. It records where they
 * come from, either a table and foreign key or a data command and parameter method, and which
 * loader type fetches them. Loaders read these values, call ForeignKeyValue or
 * GetGetParametersMethod, and cache results under Name. Clone copies the constructor values but
 * not the GetForeignKey delegate.
 */
using System;

namespace Solvetix.Core.Mapping
{
	[AttributeUsage(AttributeTargets.Class, AllowMultiple=true)]
	public class ReferenceDescription : Attribute, ICloneable
	{
		private string _DataCommandName;
        private string _GetParamsDelegateName = string.Empty;

		public string DataCommandName 
		{
			get {return _DataCommandName;}
		}

		public string GetParamsDelegateName
		{
			get {return _GetParamsDelegateName;}
		}
	
		public delegate object[] GetCommandParametersDelegate(string commandName);

		public delegate object GetForeignKeyValueDelegate(string propName);

		/// <summary>
		/// This public field is set after construction. Until it is assigned, reading
		/// ForeignKeyValue throws because the delegate is null.
		/// </summary>
		public GetForeignKeyValueDelegate GetForeignKey = null;

		public object ForeignKeyValue
		{
			// The delegate receives ThisPropertyName and returns the key value, which
			// DefaultReferenceLoader binds into its query.
			get {return GetForeignKey(ThisPropertyName);}
		}

		private string _TableName = string.Empty;

		public string TableName
		{
			get {return _TableName;}
		}

		private string _ForeignKey = string.Empty;

		public string ForeignKey
		{
			get {return _ForeignKey;}
		}

		private string _ThisPropertyName = string.Empty;

		public string ThisPropertyName
		{
			get {return _ThisPropertyName;}
		}


		private Type _ReferenceType;

		public Type ReferenceType
		{
			get {return _ReferenceType;}
		}

		private string _Name;

		public string Name
		{
			get {return _Name;}
		}


		private Type _Loader;

		public Type LoaderType
		{
			get {return _Loader;}
		}

		public ReferenceDescription(string tableName, string foreignKey, string thisPropName, Type refType, string refName, string commandName, string getParamsDelegateName, Type loaderType)
		{
			_TableName = tableName;
			_ForeignKey = foreignKey;
			_ThisPropertyName = thisPropName;
			_ReferenceType = refType;
			_Name = refName;
			_DataCommandName = commandName;
			// A null loader type falls back to DefaultReferenceLoader.
			if (loaderType != null) _Loader = loaderType;
			else _Loader = typeof(Solvetix.Core.Data.DefaultReferenceLoader);
			_GetParamsDelegateName = getParamsDelegateName;
		}

		public ReferenceDescription(string tableName, string foreignKey, string thisPropName, Type refType, string refName, string commandName, string getParamsDelegateName)
			: this(tableName, foreignKey, thisPropName, refType, refName, commandName, getParamsDelegateName, typeof(Solvetix.Core.Data.DefaultReferenceLoader))
		{
		}

		public virtual object Clone()
		{
			ReferenceDescription rd = new ReferenceDescription(this.TableName, this.ForeignKey, this.ThisPropertyName, this.ReferenceType, this.Name, this.DataCommandName, this._GetParamsDelegateName, this.LoaderType);
			return rd;
		}

		public System.Reflection.MethodInfo GetGetParametersMethod(Solvetix.Core.PersistentObjectBase obj)
		{
			// Public and non-public instance methods are searched by name. If that name has
			// overloads, GetMethod throws AmbiguousMatchException.
			System.Reflection.MethodInfo mtdInfo = obj.GetType().GetMethod(GetParamsDelegateName, System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance);
            if (mtdInfo == null) throw new SolvetixException(string.Concat("Cannot find ", GetParamsDelegateName, " on ", obj.GetType().FullName));
			return mtdInfo;
		}
	}
}

using System;
using System.Collections;
using System.Reflection;
using Solvetix.Core.Data;
using Solvetix.Core.Interfaces;
using Solvetix.Core.Mapping;

namespace Solvetix.Core
{
	/// <summary>
	/// Process-wide settings of the framework, filled by SolvetixConfigSectionHanlder (or set by
	/// hand, as the installer does).
	/// </summary>
	public static class Configuration
	{
		/// <summary>
		/// SQL Server is written under several names; they are one value.
		/// </summary>
		public enum StorageModeEnum
		{
			SQLServer = 0,
			MsSQL = SQLServer,
			Database = SQLServer,
			SQL = SQLServer,
			XML = 1,
			Access = 2
		}

		/// <summary>
		/// Keys that name a storage mode match whichever of its names they use, so a provider
		/// registered as "SQL" is found under StorageMode.ToString().
		/// </summary>
		private class StorageModeKeyComparer : IEqualityComparer
		{
			private static object Normalize(object key)
			{
				string s = key as string;
				if (s != null && Array.Exists(Enum.GetNames(typeof(StorageModeEnum)), n => string.Equals(n, s, StringComparison.OrdinalIgnoreCase)))
					return (int)Enum.Parse(typeof(StorageModeEnum), s, true);
				return key is StorageModeEnum ? (object)(int)(StorageModeEnum)key : key;
			}
			bool IEqualityComparer.Equals(object x, object y) { return object.Equals(Normalize(x), Normalize(y)); }
			int IEqualityComparer.GetHashCode(object obj) { return Normalize(obj).GetHashCode(); }
		}

		private static IDataProvider _provider;
		private static Hashtable _dataProviders = new Hashtable(new StorageModeKeyComparer());
		private static ArrayList _entityAssemblies = new ArrayList();
		private static ArrayList _mapperAssemblies = new ArrayList();

		public static IFileHelper FileHelper;
		public static StorageModeEnum StorageMode = StorageModeEnum.SQLServer;
		public static string ConnectionString = string.Empty;
		/// <summary>
		/// When set, mappers hand out the cached instance for a row whose object is already mapped.
		/// </summary>
		public static bool EnableIdentityMap = true;

		/// <summary>
		/// Storage mode name to the Assembly that holds its IDataProvider.
		/// </summary>
		public static Hashtable DataProviders
		{
			get { return _dataProviders; }
		}
		public static ArrayList EntityAssemblies
		{
			get { return _entityAssemblies; }
		}
		public static ArrayList MapperAssemblies
		{
			get { return _mapperAssemblies; }
		}

		/// <summary>
		/// Built on first use from the assembly registered for StorageMode: its first exported
		/// type implementing IDataProvider, through the parameterless constructor.
		/// </summary>
		public static IDataProvider Provider
		{
			get
			{
				if (_provider == null)
				{
					Assembly entry = (Assembly)DataProviders[StorageMode.ToString()];
					if (entry == null)
						throw new SolvetixException("No data provider is registered for storage mode " + StorageMode.ToString());
					foreach (Type t in entry.GetExportedTypes())
						if (!t.IsAbstract && typeof(IDataProvider).IsAssignableFrom(t))
						{
							_provider = (IDataProvider)t.GetConstructor(new Type[0]).Invoke(null);
							break;
						}
				}
				return _provider;
			}
		}

		internal static void ResetProvider()
		{
			_provider = null;
		}

		/// <summary>
		/// Empties the mapper registry and creates one instance of every concrete MapperBase
		/// subclass in the mapper assemblies and in the core itself (DACFieldDesc), whether or not
		/// the configuration names it; each registers itself while it is constructed.
		/// </summary>
		public static void ReloadMappers()
		{
			MapperRegistry.Clear();
			ArrayList assemblies = new ArrayList(MapperAssemblies);
			if (!assemblies.Contains(typeof(Configuration).Assembly))
				assemblies.Add(typeof(Configuration).Assembly);
			foreach (Assembly ass in assemblies)
				foreach (Type t in ass.GetExportedTypes())
					if (t.IsSubclassOf(typeof(MapperBase)) && !t.IsAbstract && t.GetConstructor(Type.EmptyTypes) != null)
						Activator.CreateInstance(t);
		}
	}
}

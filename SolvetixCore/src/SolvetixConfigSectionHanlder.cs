using System;
using System.Configuration;
using System.Reflection;
using System.Xml;
using Solvetix.Core.Interfaces;

namespace Solvetix.Core
{
	/// <summary>
	/// Reads the SolvetixConfig section: Storage (mode, connectionString), FileHelper (provider,
	/// assembly), DataProvider (mode, assembly), EntityAssembly and MapperAssembly (name). Then
	/// instantiates the mappers, which builds the data providers. A failure reaches the caller as
	/// a ConfigurationErrorsException; one from a provider constructor (such as a licence
	/// violation) lies inside the TargetInvocationExceptions of the mapper and provider
	/// constructors, three levels down.
	/// </summary>
	public class SolvetixConfigSectionHanlder : IConfigurationSectionHandler
	{
		private static string _lastSection;
		private static object _lastResult;

		/// <summary>
		/// Mono calls this on every GetConfig, so an unchanged section that was read without error
		/// is not read again (which would reload the mappers under running requests).
		/// </summary>
		public object Create(object parent, object configContext, XmlNode section)
		{
			lock (typeof(SolvetixConfigSectionHanlder))
			{
				if (_lastResult != null && section.OuterXml == _lastSection)
					return _lastResult;
				try
				{
					_lastResult = null;
					_lastResult = Read(section);
					_lastSection = section.OuterXml;
					return _lastResult;
				}
				catch (Exception ex)
				{
					throw new ConfigurationErrorsException("SolvetixConfig: " + ex.Message, ex);
				}
			}
		}

		private static object Read(XmlNode section)
		{
			Configuration.DataProviders.Clear();
			Configuration.EntityAssemblies.Clear();
			Configuration.MapperAssemblies.Clear();
			Configuration.ResetProvider();

			foreach (XmlNode node in section.ChildNodes)
			{
				if (node.NodeType != XmlNodeType.Element) continue;
				switch (node.Name)
				{
					case "Storage":
						Configuration.StorageMode = (Configuration.StorageModeEnum)Enum.Parse(typeof(Configuration.StorageModeEnum), Attr(node, "mode"), true);
						Configuration.ConnectionString = Attr(node, "connectionString");
						break;
					case "FileHelper":
						Configuration.FileHelper = (IFileHelper)Assembly.Load(Attr(node, "assembly")).CreateInstance(Attr(node, "provider"), true);
						break;
					case "DataProvider":
						Configuration.DataProviders[Attr(node, "mode")] = Assembly.Load(Attr(node, "assembly"));
						break;
					case "EntityAssembly":
						Configuration.EntityAssemblies.Add(Assembly.Load(Attr(node, "name")));
						break;
					case "MapperAssembly":
						Configuration.MapperAssemblies.Add(Assembly.Load(Attr(node, "name")));
						break;
				}
			}

			Configuration.ReloadMappers();
			return Configuration.Provider;
		}

		private static string Attr(XmlNode node, string name)
		{
			XmlAttribute a = node.Attributes[name];
			if (a == null)
				throw new ConfigurationErrorsException(string.Format("<{0}> lacks the {1} attribute", node.Name, name), node);
			return a.Value;
		}
	}
}

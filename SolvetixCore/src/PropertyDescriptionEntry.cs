namespace Solvetix.Core
{
	/// <summary>
	/// A property name and the value it must hold, for MapperBase.Find.
	/// </summary>
	public class PropertyDescriptionEntry
	{
		private string _propertyName;
		private object _value;

		public PropertyDescriptionEntry(string propertyName, object value)
		{
			_propertyName = propertyName;
			_value = value;
		}

		public string PropertyName
		{
			get { return _propertyName; }
		}

		public object Value
		{
			get { return _value; }
		}
	}
}

namespace Solvetix.Core.Metadata
{
	/// <summary>
	/// Type of a custom field; stored as its number in MD_Fields.DataType.
	/// </summary>
	public enum DataTypeEnum
	{
		Text = 1,
		Number = 2,
		DateTime = 3,
		Bool = 4
	}
}

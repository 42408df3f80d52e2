/*
 * Declares one lookup that turns a file name into a path string.
 */
namespace Solvetix.Core.Interfaces
{
	public interface IFileHelper
	{
		string GetFilePath( string fileName );
	}
}

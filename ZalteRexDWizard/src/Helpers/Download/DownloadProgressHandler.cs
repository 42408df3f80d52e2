/*
 * Declares the progress callback, which takes a bytesRead count and a totalBytes count as ints.
 */
namespace ZalteRex.DWizard.Helpers.Download
{
	public delegate void DownloadProgressHandler(int bytesRead, int totalBytes);
}

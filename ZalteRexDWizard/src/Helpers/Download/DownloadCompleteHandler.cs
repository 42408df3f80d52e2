/*
 * Declares the callback that receives the downloaded bytes together with a start-up path.
 */
namespace ZalteRex.DWizard.Helpers.Download
{
	public delegate void DownloadCompleteHandler(byte[] dataDownloaded, string _startUpPath);
}

/*
 * Holds the state of one download in public fields: the request, response stream, progress
 * callback, a byte counter and a total length that starts at -1. Received data has two possible
 * stores, a byte array and an ArrayList, plus a useFastBuffers flag that starts true.
 */
using System.IO;
using System.Net;
using System.Collections;
using ICSharpCode.SharpZipLib.Zip;
using ZalteRex.DWizard.Exceptions;
namespace ZalteRex.DWizard.Helpers.Download
{
    public class DownloadInfo
    {
        private const int BufferSize = 1024;
        public byte[] BufferRead;
        public bool useFastBuffers;
        public byte[] dataBufferFast;
        public ArrayList dataBufferSlow;
        public int dataLength;
        public int bytesProcessed;
        public WebRequest Request;
        public Stream ResponseStream;
        public DownloadProgressHandler ProgressCallback;

        public DownloadInfo()
        {
            // Each instance gets its own 1024-byte read buffer, and both data stores start null.
            BufferRead = new byte[BufferSize];
            Request = null;
            dataLength = -1;
            bytesProcessed = 0;
            useFastBuffers = true;
        }
    }

}

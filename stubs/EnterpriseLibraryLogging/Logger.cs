// Stand-in for Microsoft.Practices.EnterpriseLibrary.Logging.Logger (not served by NuGet): only Write(message, category),
// which writes a timestamped line to the trace listeners (the installer's silent log is written by the installer itself).
using System;
using System.Diagnostics;

namespace Microsoft.Practices.EnterpriseLibrary.Logging
{
    public static class Logger
    {
        public static void Write(object message, string category)
        {
            Trace.WriteLine(string.Format("{0:u} {1}", DateTime.Now, message), category);
        }
    }
}

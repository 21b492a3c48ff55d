using System.IO;
using Kim.Common.Infrastructure;
using Scanner.Engine.Core.Serializer;

namespace Scanner.Engine
{
    /// <summary>
    /// The log of scanning, Logs\scan.log in the data folder.
    /// </summary>
    public static class ScanLogger
    {
        private static readonly ILogger Logger = new FileLogger(Path.Combine(new DataStore().Folder, "Logs", "scan.log"));

        public static void Info(string message) => Logger.Info(message);
    }
}

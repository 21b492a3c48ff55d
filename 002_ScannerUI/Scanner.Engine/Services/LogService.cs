/*
 * Packs every file of the Logs folder under the data folder into one in-memory zip and uploads it
 * through PdtServiceClient under the station code. Upload wraps Send in message boxes, reporting
 * success or the exception's message instead of throwing.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Windows;
using PDTService.Service;
using Scanner.Engine.Core.Serializer;
using Scanner.Engine.Dto;

namespace Scanner.Engine.Services
{
    /// <summary>
    /// Sends the station's logs (Logs in the data folder) to the exam server as one zip.
    /// </summary>
    public class LogService
    {
        private readonly DataStore _store;

        public LogService(DataStore store)
        {
            _store = store;
        }

        public void Upload(Window owner, Station station)
        {
            try
            {
                Send(station);
                MessageBox.Show(owner, "Журнал работы станции отправлен.", "Отправка журнала", MessageBoxButton.OK, MessageBoxImage.Information);
            }
            catch (Exception e)
            {
                MessageBox.Show(owner, e.Message, "Ошибка отправки журнала", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Returns where the exam server stored the logs.
        /// </summary>
        public string Send(Station station)
        {
            // Two-digit region and four-digit PPE, e.g. 7 and 12 give 070012 and the zip name
            // Logs_070012.zip.
            var code = $"{station.Region:00}{station.Ppe:0000}";
            return new PdtServiceClient().Upload(code, $"Logs_{code}.zip", ZipLogs());
        }

        public byte[] ZipLogs()
        {
            var folder = Path.Combine(_store.Folder, "Logs");
            using (var zip = new MemoryStream())
            {
                // leaveOpen keeps the MemoryStream usable after the archive is disposed, and
                // disposing the archive writes its directory, so ToArray must follow this block; a
                // missing Logs folder gives an empty zip.
                using (var archive = new ZipArchive(zip, ZipArchiveMode.Create, true))
                    foreach (var file in Directory.Exists(folder) ? Directory.GetFiles(folder) : new string[0])
                        using (var source = new FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                        using (var entry = archive.CreateEntry(Path.GetFileName(file)).Open())
                            source.CopyTo(entry);
                // Returned only after the archive is closed, so the bytes form a complete zip.
                return zip.ToArray();
            }
        }
    }
}

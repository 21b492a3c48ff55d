// Stand-in for the maker's PDTService client of the exam server: the files it would send are written
// to a local folder that the appSettings key "ExamServerFolder" names; no network is used.
using System;
using System.Configuration;
using System.IO;

namespace PDTService.Service
{
    public class PdtServiceClient
    {
        private readonly string _folder;

        public PdtServiceClient() : this(ConfigurationManager.AppSettings["ExamServerFolder"])
        {
        }

        public PdtServiceClient(string folder)
        {
            if (string.IsNullOrEmpty(folder))
                throw new ConfigurationErrorsException("The exam server folder (appSettings ExamServerFolder) is not set.");
            _folder = folder;
        }

        /// <summary>Sends a file of the station to the exam server; returns where it was stored.</summary>
        public string Upload(string stationCode, string fileName, byte[] content)
        {
            var folder = Path.Combine(_folder, stationCode);
            Directory.CreateDirectory(folder);
            var path = Path.Combine(folder, $"{DateTime.Now:yyyyMMdd_HHmmss}_{Path.GetFileName(fileName)}");
            File.WriteAllBytes(path, content);
            return path;
        }
    }
}

using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Prism.Services.Dialogs;
using Scanner.Engine.Dto;

namespace Scanner.Engine.Interfaces
{
    /// <summary>
    /// The export of the scanned rooms and of the test scan.
    /// </summary>
    public interface IExportService
    {
        /// <summary>
        /// Asks for the folder of the result file; null when the choice is cancelled.
        /// </summary>
        string ExportResultFile(int region, int ppe, DateTime examDate);

        Task CreateCommonFileForExport(ExportParams parameters);

        Task DeleteOldFiles(IEnumerable<string> files);

        /// <summary>
        /// Shows the export summary; false when the user declines.
        /// </summary>
        bool ShowSummary(DialogParameters parameters);

        string TestPackageFileName(Station station, ExamView exam, int auditoryCount, int worksCount);

        void SaveTestScanPackage(string file, Station station, ExamView exam, List<Scan> scans);
    }
}

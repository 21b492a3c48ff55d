using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Scanner.Engine.Dto;
using Scanner.Engine.Enums;

namespace Scanner.Engine.Interfaces
{
    /// <summary>
    /// The scanners of the station and the scanning of a room.
    /// </summary>
    public interface IScanManager
    {
        event EventHandler OnScanningCompleted;

        event EventHandler<ScanCompletedEventArgs> OnScanProcessCompleted;

        ScanProviderType ProviderType { get; }

        IEnumerable<string> GetScanners();

        string GetScannerProfileName(string scanner, ExamView exam, Auditory auditory);

        /// <summary>
        /// Throws when the scanner is not ready.
        /// </summary>
        void CheckReadyForScan(string scanner, string profileName);

        /// <summary>
        /// Returns at once; the events carry the given sender when the scan ends.
        /// </summary>
        void StartScan(object sender, ExamView exam, Auditory auditory, string scanner, string profileName);

        void StartTestScan(Station station, ExamView exam, Auditory auditory, string scanner, string profileName, bool useStaffCalibrationSheet);

        Task<Auditory> Sort(Station station, ExamView exam, Auditory auditory, bool isFullSet);
    }
}

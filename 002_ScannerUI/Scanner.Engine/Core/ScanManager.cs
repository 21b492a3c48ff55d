// The scanner device is a stand-in (provider Simulated): a scanner is a folder of page images, the
// one that appSettings "ScanFolder" names. A scan takes the images lying in it, in name order, one
// Scan each (see FormRecognition), and moves each page with its sidecar into the folder's "Scanned"
// subfolder, as a feeder empties into its tray. TWAIN and recognition-server providers are not rebuilt.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Scanner.Engine.Core.Serializer;
using Scanner.Engine.Dto;
using Scanner.Engine.Enums;
using Scanner.Engine.Exceptions;
using Scanner.Engine.Interfaces;

namespace Scanner.Engine.Core
{
    /// <summary>
    /// Scans into the rooms of the <see cref="DataStore"/> and sorts their scans.
    /// </summary>
    public class ScanManager : IScanManager
    {
        private static readonly string[] ImageExtensions = { ".png", ".jpg", ".jpeg", ".tif", ".tiff", ".bmp", ".gif" };

        private readonly DataStore _store;

        public ScanManager(DataStore store)
        {
            _store = store;
        }

        public event EventHandler OnScanningCompleted;

        public event EventHandler<ScanCompletedEventArgs> OnScanProcessCompleted;

        public ScanProviderType ProviderType => ScanProviderType.Simulated;

        /// <summary>
        /// The configured folder, while it exists.
        /// </summary>
        public IEnumerable<string> GetScanners()
        {
            var folder = ConfigurationManager.AppSettings["ScanFolder"];
            if (string.IsNullOrEmpty(folder))
                return Enumerable.Empty<string>();
            folder = Path.GetFullPath(Environment.ExpandEnvironmentVariables(folder));
            return Directory.Exists(folder) ? new[] { folder } : Enumerable.Empty<string>();
        }

        public string GetScannerProfileName(string scanner, ExamView exam, Dto.Auditory auditory) =>
            auditory?.IsStaff == true ? "Формы ППЭ" : auditory?.IsTest == true ? "Тестовое сканирование" : $"Бланки {exam.Subject.BlankSetType}";

        public void CheckReadyForScan(string scanner, string profileName)
        {
            if (string.IsNullOrEmpty(scanner) || !Directory.Exists(scanner))
                throw new InvalidOperationException($"Сканер {scanner} не подключен.");
            if (!Pages(scanner).Any())
                throw new InvalidOperationException($"В сканере {scanner} нет листов ({profileName}).");
        }

        /// <summary>
        /// Scans in the background. A page that cannot be read stops the scan; the pages read before
        /// it are kept.
        /// </summary>
        public void StartScan(object sender, ExamView exam, Dto.Auditory auditory, string scanner, string profileName)
        {
            Task.Run(() =>
            {
                var args = new ScanCompletedEventArgs { AuditoryId = auditory.Id };
                var scanned = new List<Scan>();
                try
                {
                    foreach (var page in Pages(scanner))
                    {
                        var scan = FormRecognition.Recognize(page);
                        Feed(page);
                        scanned.Add(scan);
                    }
                }
                catch (Exception e)
                {
                    args.Error = e;
                }
                OnScanningCompleted?.Invoke(sender, EventArgs.Empty);
                try
                {
                    _store.Change(s =>
                    {
                        var number = ScanRules.Scans(s, auditory.Id).Select(x => x.BlankNumber).DefaultIfEmpty().Max();
                        foreach (var scan in scanned)
                        {
                            scan.AuditoryId = auditory.Id;
                            scan.BlankNumber = ++number;
                        }
                        s.Scans.AddRange(scanned);
                        return ScanRules.Store(s, auditory.Id, exam.Subject, l => l);
                    });
                }
                catch (Exception e)
                {
                    args.Error = args.Error ?? e;
                }
                OnScanProcessCompleted?.Invoke(sender, args);
            });
        }

        /// <summary>
        /// Feeds one page, which must be the calibration sheet of the room or of the staff.
        /// </summary>
        public void StartTestScan(Station station, ExamView exam, Dto.Auditory auditory, string scanner, string profileName, bool useStaffCalibrationSheet)
        {
            var page = Pages(scanner).FirstOrDefault() ?? throw new CalibrationSheetNotCompletedException("Калибровочный лист не отсканирован.");
            FormRecognition.Read(page).TryGetValue("type", out var type);
            Feed(page);
            var expected = useStaffCalibrationSheet ? "StaffCalibration" : "Calibration";
            if (!string.Equals(type, expected, StringComparison.OrdinalIgnoreCase))
                throw new WrongCalibrationSheetException(useStaffCalibrationSheet ? "Отсканирован не калибровочный лист штаба." : "Отсканирован не калибровочный лист.");
        }

        /// <summary>
        /// Sorts a room's scans in scan order, or, for a full set, with each participant's set together.
        /// </summary>
        public Task<Dto.Auditory> Sort(Station station, ExamView exam, Dto.Auditory auditory, bool isFullSet) =>
            Task.FromResult(_store.Change(s => ScanRules.Store(s, auditory.Id, exam.Subject, l => isFullSet ? ScanRules.Link(l) : l)));

        private static IEnumerable<string> Pages(string scanner) => Directory.GetFiles(scanner)
            .Where(f => ImageExtensions.Contains(Path.GetExtension(f).ToLowerInvariant()))
            .OrderBy(f => f, StringComparer.OrdinalIgnoreCase)
            .ToList();

        private static void Feed(string page)
        {
            var tray = Directory.CreateDirectory(Path.Combine(Path.GetDirectoryName(page), "Scanned")).FullName;
            foreach (var file in new[] { page, FormRecognition.Sidecar(page) }.Where(File.Exists))
            {
                var target = Path.Combine(tray, Path.GetFileName(file));
                File.Delete(target);
                File.Move(file, target);
            }
        }
    }
}

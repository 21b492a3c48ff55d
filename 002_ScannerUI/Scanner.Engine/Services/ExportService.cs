/*
 * Turns stored scans into export files. CreateCommonFileForExport selects the chosen rooms of one
 * exam, builds a DataPackage with each room's scans ordered by blank number, passes every image
 * through the function from Encryption, serialises it to a .bnk file and stamps the rooms' export
 * time. Encryption either passes data through or wraps each image in a CMS envelope for the
 * certificate package's recipients. The dialog helpers pick the folder and confirm the summary;
 * test scans go to a TIFF through TestScanPackage.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography.Pkcs;
using System.Security.Cryptography.X509Certificates;
using System.Threading.Tasks;
using System.Windows;
using Data.Transfer.Enities;
using Kim.Common.Configurations;
using Microsoft.WindowsAPICodePack.Dialogs;
using Prism.Services.Dialogs;
using Scanner.Engine.Core.PackageContent;
using Scanner.Engine.Core.Serializer;
using Scanner.Engine.Dto;
using Scanner.Engine.Exceptions;
using Scanner.Engine.Interfaces;

namespace Scanner.Engine.Services
{
    /// <summary>
    /// Exports the scanned rooms of an exam as a data package (*.bnk), and the test scan as a
    /// TIFF of pages. With encryption on, each image of the package is enveloped (CMS) for the
    /// RSA certificates of the certificate package.
    /// </summary>
    public class ExportService : IExportService
    {
        /// <summary>
        /// The OID of rsaEncryption; each certificate's public key must carry it, since every
        /// envelope is encrypted to all certificates.
        /// </summary>
        private const string Rsa = "1.2.840.113549.1.1.1";

        private readonly DataStore _store;
        private readonly IDataPackageSerialiser _serialiser;
        private readonly IConfigurationService _configuration;

        public ExportService(DataStore store, IDataPackageSerialiser serialiser, IConfigurationService configuration)
        {
            _store = store;
            _serialiser = serialiser;
            _configuration = configuration;
        }

        /// <summary>
        /// The exam's folder in the folder that the user picks.
        /// </summary>
        public string ExportResultFile(int region, int ppe, DateTime examDate)
        {
            using (var dlg = new CommonOpenFileDialog { IsFolderPicker = true, Title = "Папка для экспорта результатов" })
            {
                if (dlg.ShowDialog(Application.Current?.MainWindow) != CommonFileDialogResult.Ok)
                    return null;
                // The folder name joins region, PPE and date, e.g. region 5 and PPE 123 give
                // 05_0123_ followed by the date as yyyyMMdd; CreateDirectory returns an existing
                // folder unchanged.
                return Directory.CreateDirectory(Path.Combine(dlg.FileName, $"{region:00}_{ppe:0000}_{examDate:yyyyMMdd}")).FullName;
            }
        }

        /// <summary>
        /// Writes the package of the rooms with their scans in order, and marks the rooms exported.
        /// </summary>
        public Task CreateCommonFileForExport(ExportParams parameters)
        {
            var codes = parameters.Auditories.Select(a => a.Code).ToList();
            var exam = parameters.Exam;
            // Built before reading the store, so a missing or non-RSA certificate package fails
            // the export before any file is written.
            var encrypt = Encryption();
            // Rooms are matched by code within this exam; the same query later stamps
            // ExportDateTime, so both steps cover the same rooms.
            Func<StationState, IEnumerable<Auditory>> rooms = s => s.Auditories.Where(a => a.ExamId == exam.Id && codes.Contains(a.Code));
            var package = _store.Read(s => new DataPackage
            {
                RegionCode = parameters.Station.Region ?? 0,
                StationCode = parameters.Station.Ppe ?? 0,
                ExamDate = exam.ExamDate.ToString("dd.MM.yyyy"),
                SubjectCode = exam.Subject.Code,
                File = TypeFile.Archive,
                Auditorium = rooms(s).OrderBy(a => a.Code).Select(a => new AuditoryPackage
                {
                    AuditoryCode = a.Code,
                    ScanDocuments = s.Scans.Where(scan => scan.AuditoryId == a.Id).OrderBy(scan => scan.BlankNumber)
                        .Select(scan => new ScanDocument { DocType = scan.BlankType, Image = encrypt(scan.Image?.Data ?? new byte[0]) }).ToList()
                }).ToList()
            });
            // The time of day in the name keeps repeated exports of one exam in one folder apart,
            // down to the second.
            var file = Path.Combine(parameters.Path, $"{package.RegionCode:00}_{package.StationCode:0000}_{exam.ExamDate:yyyyMMdd}_{exam.Subject.Code:00}_{DateTime.Now:HHmmss}.bnk");
            using (var stream = File.Create(file))
                _serialiser.Write(package, stream);
            // ToList forces the lazy Select to run inside Change, so the timestamps are actually
            // set; each room takes its own DateTime.Now.
            _store.Change(s => rooms(s).Select(a => a.ExportDateTime = DateTime.Now).ToList());
            return Task.CompletedTask;
        }

        private Func<byte[], byte[]> Encryption()
        {
            if (_configuration.EncryptionType == EncryptionType.None)
                return data => data;
            // Read on each export, so the package stored last is the one used.
            var package = _store.Read(s => s.CertPackage) ?? throw new InvalidOperationException("Пакет сертификатов РЦОИ не загружен.");
            var certificates = CertificateService.Certificates(package.Data);
            // Checked for all certificates up front, giving a clear error rather than a failure
            // inside Encrypt.
            if (certificates.Cast<X509Certificate2>().Any(c => c.PublicKey.Oid.Value != Rsa))
                throw new CertificatePackageKeyAlgoritmException($"Пакет сертификатов {package.FileName} содержит ключи, которыми экспорт не шифрует (нужен RSA).");
            return data =>
            {
                var envelope = new EnvelopedCms(new ContentInfo(data));
                // One envelope per image, encrypted to every certificate in the package, each
                // identified by issuer and serial number, so any of their private keys can open
                // it.
                envelope.Encrypt(new CmsRecipientCollection(SubjectIdentifierType.IssuerAndSerialNumber, certificates));
                return envelope.Encode();
            };
        }

        public Task DeleteOldFiles(IEnumerable<string> files)
        {
            // File.Delete ignores a file that does not exist; a locked file throws and stops the
            // remaining deletions.
            foreach (var file in files)
                File.Delete(file);
            return Task.CompletedTask;
        }

        /// <summary>
        /// Shows the summary's text; old packages of the rooms are deleted after the export.
        /// </summary>
        public bool ShowSummary(DialogParameters parameters)
        {
            var text = $"{parameters.GetValue<object>("summary")}";
            // Only adds a note; the deletion itself happens in DeleteOldFiles.
            if (parameters.GetValue<bool>("hasOldFiles"))
                text += "\r\n\r\nРанее выгруженные файлы этих аудиторий в папке будут удалены.";
            return MessageBox.Show(Application.Current?.MainWindow, text + "\r\n\r\nПродолжить экспорт?", "Экспорт данных",
                MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes;
        }

        public string TestPackageFileName(Station station, ExamView exam, int auditoryCount, int worksCount) =>
            $"Тест_{exam.FileName(station)}_{auditoryCount}_{worksCount}.tiff";

        /// <summary>
        /// The header line holds region, PPE, exam date and subject code, separated by spaces.
        /// </summary>
        public void SaveTestScanPackage(string file, Station station, ExamView exam, List<Scan> scans) =>
            TestScanPackage.Write(file, $"{station.Region:00} {station.Ppe:0000} {exam.ExamDate:dd.MM.yyyy} {exam.Subject.Code:00}", scans);
    }
}

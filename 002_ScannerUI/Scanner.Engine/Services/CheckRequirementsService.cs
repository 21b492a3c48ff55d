/*
 * Keeps each exam's check-list flags in the data store. Every method goes through Change, which
 * creates the exam's list on first use, applies the edit, refreshes CertificatePackageLoaded from
 * the stored package and, when asked, discards the test rooms' scans. Each call returns the same
 * stored list object, so callers see the updated flags.
 */
using System;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using System.Threading.Tasks;
using Scanner.Engine.Core.Serializer;
using Scanner.Engine.Dto;
using Scanner.Engine.Interfaces;

namespace Scanner.Engine.Services
{
    /// <summary>
    /// Keeps each exam's check list in the <see cref="DataStore"/>. A new scanner needs a new
    /// calibration and test scan; resetting the test scan discards the test room's scans.
    /// </summary>
    public class CheckRequirementsService : ICheckRequirementsService
    {
        private readonly DataStore _store;

        public CheckRequirementsService(DataStore store)
        {
            _store = store;
        }

        /// <summary>
        /// An empty edit used as a read; it still creates and stores the list when missing and
        /// refreshes the certificate flag.
        /// </summary>
        public Task<ExamCheckList> LoadCheckList(ExamView exam) => Change(exam.Id, c => { });

        public Task<ExamCheckList> SetDateTimeChecked(ExamView exam, bool isChecked) => Change(exam.Id, c => c.SystemDateTimeChecked = isChecked);

        public Task<ExamCheckList> SetScanner(ExamView exam, string scanner) => Change(exam.Id, c =>
        {
            // Choosing the scanner already selected keeps calibration and test scan; only a
            // different name clears both.
            if (c.ScannerName == scanner)
                return;
            c.ScannerName = scanner;
            c.ScannerSelected = true;
            c.ScannerCalibrationCompleted = false;
            c.TestScanCompleted = false;
        });

        /// <summary>
        /// Unlike SetScanner, this leaves TestScanCompleted as it was.
        /// </summary>
        public Task<ExamCheckList> ResetScanner(ExamView exam) => Change(exam.Id, c =>
        {
            c.ScannerName = null;
            c.ScannerSelected = false;
            c.ScannerCalibrationCompleted = false;
        });

        public Task<ExamCheckList> SetScannerCalibrationState(ExamView exam, bool completed) => Change(exam.Id, c => c.ScannerCalibrationCompleted = completed);

        public Task<ExamCheckList> ResetScannerCalibrationState(ExamView exam) => SetScannerCalibrationState(exam, false);

        public Task<ExamCheckList> SetTestScanCompleted(ExamView exam, bool completed) => Change(exam.Id, c => c.TestScanCompleted = completed);

        /// <summary>
        /// The discard flag also removes the test rooms' scans and resets their statistic.
        /// </summary>
        public Task<ExamCheckList> ResetTestScan(ExamView exam) => Change(exam.Id, c => c.TestScanCompleted = false, true);

        public Task ResetTestScanState(Guid examId) => Change(examId, c => c.TestScanCompleted = false, true);

        /// <summary>
        /// A null certificate records the token as not checked.
        /// </summary>
        public Task<ExamCheckList> SetTokenValidated(ExamView exam, X509Certificate2 certificate) => Change(exam.Id, c => c.TokenChecked = certificate != null);

        public Task<ExamCheckList> SetProtocolSaved(ExamView exam, bool saved) => Change(exam.Id, c => c.ProtocolSaved = saved);

        private Task<ExamCheckList> Change(Guid examId, Action<ExamCheckList> change, bool discardTestScans = false) => Task.FromResult(_store.Change(s =>
        {
            if (!s.CheckLists.TryGetValue(examId, out var checkList))
                s.CheckLists[examId] = checkList = new ExamCheckList();
            change(checkList);
            // Recomputed on every change, so the flag follows a package saved or deleted after
            // this list was created.
            checkList.CertificatePackageLoaded = s.CertPackage != null;
            if (discardTestScans)
            {
                // Only this exam's rooms marked IsTest; each gets a fresh AuditoryStatistic so its
                // counts match the emptied scan list.
                foreach (var test in s.Auditories.Where(a => a.ExamId == examId && a.IsTest))
                {
                    s.Scans.RemoveAll(scan => scan.AuditoryId == test.Id);
                    test.Statistic = new AuditoryStatistic();
                }
            }
            return checkList;
        }));
    }
}

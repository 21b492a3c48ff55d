using System;
using System.Security.Cryptography.X509Certificates;
using System.Threading.Tasks;
using Scanner.Engine.Dto;

namespace Scanner.Engine.Interfaces
{
    /// <summary>
    /// The check list of the technical preparation of an exam.
    /// </summary>
    public interface ICheckRequirementsService
    {
        Task<ExamCheckList> LoadCheckList(ExamView exam);

        Task<ExamCheckList> SetDateTimeChecked(ExamView exam, bool isChecked);

        Task<ExamCheckList> SetScanner(ExamView exam, string scanner);

        Task<ExamCheckList> ResetScanner(ExamView exam);

        Task<ExamCheckList> SetScannerCalibrationState(ExamView exam, bool completed);

        Task<ExamCheckList> ResetScannerCalibrationState(ExamView exam);

        Task<ExamCheckList> SetTestScanCompleted(ExamView exam, bool completed);

        Task<ExamCheckList> ResetTestScan(ExamView exam);

        Task ResetTestScanState(Guid examId);

        /// <summary>
        /// A null certificate means the token did not pass the login.
        /// </summary>
        Task<ExamCheckList> SetTokenValidated(ExamView exam, X509Certificate2 certificate);

        Task<ExamCheckList> SetProtocolSaved(ExamView exam, bool saved);
    }
}

/*
 * The contract ExamService fulfils over the DataStore: the station and its token, the region,
 * subject and date lists, and the exams with their rooms. Deleting an exam also removes its rooms,
 * their scans, its check list and its key state.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Kim.Common.Infrastructure.Enums;
using Scanner.Engine.Dto;

namespace Scanner.Engine.Interfaces
{
    /// <summary>
    /// The station, its exams and their rooms.
    /// </summary>
    public interface IExamService
    {
        Task<Station> GetStationAsync();

        Task<Station> SaveStationAsync(Station station);

        Task<Token> GetTokenAsync();

        Task SaveTokenAsync(Token token);

        Task<IEnumerable<Region>> GetRegionsAsync();

        Task<IEnumerable<Subject>> GetSubjectsAsync();

        Task<DateTime[]> GetExamDatesAsync();

        Task<IEnumerable<ExamView>> GetExamsAsync();

        Task<ExamView> CreateExamAsync(Subject subject, DateTime examDate);

        Task DeleteExamAsync(ExamView exam);

        /// <summary>
        /// Throws when the exam is not stored.
        /// </summary>
        Task<ExamView> EndExamAsync(ExamView exam, EndExamReason reason);

        Task<bool> HasBlanksAsync(Guid examId);

        Task<bool> HasScansAsync(Guid examId);

        Task<bool> AuditoriesExists(Guid examId);

        Task<Auditory> GetAuditoryAsync(Guid examId, Guid auditoryId);

        /// <summary>
        /// A staff or test room is created when missing; any other code returns null when absent.
        /// </summary>
        Task<Auditory> GetAuditoryAsync(Guid examId, int code);

        Task<Auditory> GetOrCreateTestAuditory(ExamView exam);

        /// <summary>
        /// The test room is left out.
        /// </summary>
        Task<List<Auditory>> GetAuditoriesAsync(ExamView exam);

        Task<List<int>> GetExistingAuditoryCodesAsync(Guid examId);

        /// <summary>
        /// Throws when another room of the exam has the same code; an empty id is replaced by a new
        /// one.
        /// </summary>
        Task<Auditory> AddOrUpdateAuditory(Auditory auditory);

        Task DeleteAuditoryAsync(Auditory auditory);

        /// <summary>
        /// Does nothing when exam or room is null; a room already stored is left unchanged.
        /// </summary>
        Task SaveCurrentAuditoryAsync(ExamView exam, Auditory auditory);

        Task<Auditory> SetIgnoreNotificationsAsync(Guid auditoryId);

        Task<KeyAndJournalsState> GetKeyAndJournalsStateAsync(ExamView exam);

        string GetExportNotificationReportFileName(Station station, ExamView exam);
    }
}

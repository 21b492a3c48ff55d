using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Kim.Common.Infrastructure.Enums;
using Scanner.Engine.Core;
using Scanner.Engine.Core.Auditory;
using Scanner.Engine.Core.Serializer;
using Scanner.Engine.Dto;
using Scanner.Engine.Interfaces;

namespace Scanner.Engine.ExamService
{
    /// <summary>
    /// The station, its exams and rooms, kept in the <see cref="DataStore"/>.
    /// </summary>
    public class ExamService : IExamService
    {
        private readonly DataStore _store;

        public ExamService(DataStore store)
        {
            _store = store;
        }

        public Task<Station> GetStationAsync() => Read(s => s.Station);

        /// <summary>
        /// Only a station that is not stored yet may have its region changed.
        /// </summary>
        public Task<Station> SaveStationAsync(Station station) => Change(s =>
        {
            station.CanChangeRegion = false;
            return s.Station = station;
        });

        public Task<Token> GetTokenAsync() => Read(s => s.Token);

        public Task SaveTokenAsync(Token token) => Change(s => s.Token = token);

        public Task<IEnumerable<Region>> GetRegionsAsync() => Task.FromResult<IEnumerable<Region>>(ReferenceData.Current.Regions);

        public Task<IEnumerable<Subject>> GetSubjectsAsync() => Task.FromResult<IEnumerable<Subject>>(ReferenceData.Current.Subjects);

        public Task<DateTime[]> GetExamDatesAsync() => Task.FromResult(ReferenceData.Current.ExamDates.Select(d => d.Date).OrderBy(d => d).ToArray());

        public Task<IEnumerable<ExamView>> GetExamsAsync() => Read(s => s.Exams.AsEnumerable());

        public Task<ExamView> CreateExamAsync(Subject subject, DateTime examDate) => Change(s =>
        {
            var exam = new ExamView { Id = Guid.NewGuid(), Subject = subject, ExamDate = examDate };
            s.Exams.Add(exam);
            return exam;
        });

        /// <summary>
        /// Removes the exam with its rooms, their scans, its check list and key state.
        /// </summary>
        public Task DeleteExamAsync(ExamView exam) => Change(s =>
        {
            var rooms = s.Auditories.Where(a => a.ExamId == exam.Id).Select(a => a.Id).ToList();
            s.Scans.RemoveAll(scan => rooms.Contains(scan.AuditoryId));
            s.Auditories.RemoveAll(a => a.ExamId == exam.Id);
            s.CheckLists.Remove(exam.Id);
            s.KeyStates.Remove(exam.Id);
            return s.Exams.RemoveAll(e => e.Id == exam.Id);
        });

        public Task<ExamView> EndExamAsync(ExamView exam, EndExamReason reason) => Change(s =>
        {
            var stored = s.Exams.FirstOrDefault(e => e.Id == exam.Id) ?? throw new InvalidOperationException($"Экзамен {exam.Info()} не найден.");
            stored.EndExamReason = reason;
            return stored;
        });

        /// <summary>
        /// Whether forms of participants were scanned: scans in the exam's rooms other than the
        /// staff and test rooms.
        /// </summary>
        public Task<bool> HasBlanksAsync(Guid examId) => Read(s => HasScans(s, examId, a => !a.IsStaff));

        public Task<bool> HasScansAsync(Guid examId) => Read(s => HasScans(s, examId, a => true));

        public Task<bool> AuditoriesExists(Guid examId) => Read(s => Rooms(s, examId).Any());

        public Task<Auditory> GetAuditoryAsync(Guid examId, Guid auditoryId) =>
            Read(s => s.Auditories.FirstOrDefault(a => a.ExamId == examId && a.Id == auditoryId));

        /// <summary>
        /// The room with the code; the staff and the test room are created when the exam has none.
        /// </summary>
        public Task<Auditory> GetAuditoryAsync(Guid examId, int code)
        {
            Func<StationState, Auditory> found = s => s.Auditories.FirstOrDefault(a => a.ExamId == examId && a.Code == code);
            if (code != AuditoryCodes.Staff && code != AuditoryCodes.Test)
                return Read(found);
            return Change(s => found(s) ?? Add(s, new Auditory { Id = Guid.NewGuid(), ExamId = examId, Code = code }));
        }

        public Task<Auditory> GetOrCreateTestAuditory(ExamView exam) => GetAuditoryAsync(exam.Id, AuditoryCodes.Test);

        /// <summary>
        /// The exam's rooms without the test room.
        /// </summary>
        public Task<List<Auditory>> GetAuditoriesAsync(ExamView exam) => Read(s => Rooms(s, exam.Id).ToList());

        public Task<List<int>> GetExistingAuditoryCodesAsync(Guid examId) => Read(s => Rooms(s, examId).Select(a => a.Code).ToList());

        /// <summary>
        /// Stores a new or changed room; a new room gets its id. Two rooms of an exam never share a
        /// code.
        /// </summary>
        public Task<Auditory> AddOrUpdateAuditory(Auditory auditory) => Change(s =>
        {
            if (s.Auditories.Any(a => a.ExamId == auditory.ExamId && a.Code == auditory.Code && a.Id != auditory.Id))
                throw new InvalidOperationException($"Аудитория {auditory.Code:0000} уже есть.");
            if (auditory.Id == Guid.Empty)
                auditory.Id = Guid.NewGuid();
            s.Auditories.RemoveAll(a => a.Id == auditory.Id);
            return Add(s, auditory);
        });

        /// <summary>
        /// Only a room other than the staff room, with no scans, is deleted.
        /// </summary>
        public Task DeleteAuditoryAsync(Auditory auditory) => Change(s =>
        {
            if (auditory.IsStaff)
                throw new InvalidOperationException("Штаб не удаляется.");
            if (s.Scans.Any(scan => scan.AuditoryId == auditory.Id))
                throw new InvalidOperationException($"В аудитории {auditory.Code:0000} есть отсканированные изображения.");
            return s.Auditories.RemoveAll(a => a.Id == auditory.Id);
        });

        /// <summary>
        /// Stores the current room when the store lacks it. A stored room stays as stored: each of
        /// its changes is written where it is made, and the copy may be older (an export mark).
        /// </summary>
        public Task SaveCurrentAuditoryAsync(ExamView exam, Auditory auditory) => exam == null || auditory == null
            ? Task.CompletedTask
            : Change(s => s.Auditories.FirstOrDefault(a => a.Id == auditory.Id) ?? Add(s, auditory));

        public Task<Auditory> SetIgnoreNotificationsAsync(Guid auditoryId) => Change(s =>
        {
            var auditory = s.Auditories.First(a => a.Id == auditoryId);
            auditory.IgnoreNotifications = true;
            return auditory;
        });

        public Task<KeyAndJournalsState> GetKeyAndJournalsStateAsync(ExamView exam) =>
            Read(s => s.KeyStates.TryGetValue(exam.Id, out var state) ? state : new KeyAndJournalsState());

        public string GetExportNotificationReportFileName(Station station, ExamView exam) =>
            $"Уведомления_{exam.FileName(station)}.pdf";

        private static IEnumerable<Auditory> Rooms(StationState s, Guid examId) => s.Auditories.Where(a => a.ExamId == examId && !a.IsTest);

        private static bool HasScans(StationState s, Guid examId, Func<Auditory, bool> room)
        {
            var rooms = Rooms(s, examId).Where(room).Select(a => a.Id).ToList();
            return s.Scans.Any(scan => rooms.Contains(scan.AuditoryId));
        }

        private static Auditory Add(StationState s, Auditory auditory)
        {
            s.Auditories.Add(auditory);
            return auditory;
        }

        private Task<T> Read<T>(Func<StationState, T> read) => Task.FromResult(_store.Read(read));

        private Task<T> Change<T>(Func<StationState, T> change) => Task.FromResult(_store.Change(change));
    }
}

/*
 * Reads and edits the scans of the rooms kept in DataStore. Each edit is written as a function
 * over the room's list. It either reorders or filters that list, or changes the selected scans in
 * place, and it is handed to ScanRules.Store inside DataStore.Change. Results are wrapped in
 * completed tasks, so nothing here runs in the background. The chosen scanner is kept in the
 * exam's check list, and rotation is kept on the scan's image.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using Kim.Common.Infrastructure.Enums;
using Kim.Extension;
using Scanner.Engine.Core;
using Scanner.Engine.Core.Auditory;
using Scanner.Engine.Core.Serializer;
using Scanner.Engine.Dto;
using Scanner.Engine.Dto.Thumbnails.Generator;
using Scanner.Engine.Interfaces;

namespace Scanner.Engine.Services
{
    /// <summary>
    /// The scans of the rooms in the <see cref="DataStore"/>. Each change stores the room's scans
    /// renumbered and checked, with its statistic, and returns the stored room.
    /// </summary>
    public class ScanService : IScanService
    {
        private readonly DataStore _store;

        public ScanService(DataStore store)
        {
            _store = store;
        }

        /// <summary>
        /// Returns null when the exam has no check list yet.
        /// </summary>
        public string GetScanner(Guid examId) => _store.Read(s => s.CheckLists.TryGetValue(examId, out var checkList) ? checkList.ScannerName : null);

        public void ChangeScanner(Guid examId, string scanner) => _store.Change(s =>
        {
            // The check list is created the first time a scanner is chosen for the exam.
            if (!s.CheckLists.TryGetValue(examId, out var checkList))
                s.CheckLists[examId] = checkList = new ExamCheckList();
            checkList.ScannerName = scanner;
            checkList.ScannerSelected = true;
            return checkList;
        });

        /// <summary>
        /// With onlyWithErrors, only scans that have any bit of BadFormatType.Err set are kept;
        /// otherwise every scan of the room is returned.
        /// </summary>
        public Task<IEnumerable<Scan>> GetAuditoryScansAsync(Guid auditoryId, bool onlyWithErrors = false) =>
            Task.FromResult(_store.Read(s => ScanRules.Scans(s, auditoryId).Where(x => !onlyWithErrors || (x.BadFormat & BadFormatType.Err) != 0)));

        public Task<Scan> GetScanAsync(Guid scanId) => Task.FromResult(_store.Read(s => s.Scans.FirstOrDefault(x => x.Id == scanId)));

        /// <summary>
        /// Returns null when no scan has that id.
        /// </summary>
        public async Task<ScanImage> GetImageAsync(Guid scanId) => (await GetScanAsync(scanId))?.Image;

        /// <summary>
        /// Its number and blank type, with its subject when that is not the exam's.
        /// </summary>
        public string GetScanName(Scan scan, Subject subject)
        {
            var name = $"{scan.BlankNumber:0000} {scan.BlankType.GetDescription()}";
            // Only participant scans get the subject suffix. If subject is null, the comparison is
            // with null, so every participant scan gets it. For example, blank 7 of subject 2 in
            // an exam of subject 1 reads "0007 <type> (предмет 02)".
            return ScanRules.IsParticipant(scan) && scan.SubjectCode != subject?.Code ? $"{name} (предмет {scan.SubjectCode:00})" : name;
        }

        /// <summary>
        /// Without a comment, the pages' comment is removed.
        /// </summary>
        public Task SetCommentAsync(Station station, Auditory auditory, Subject subject, List<Guid> keys, string comment = null) =>
            Change(auditory.Id, subject, scan => scan.Comment = string.IsNullOrEmpty(comment) ? null : comment, keys);

        public Task SetCurrentSubjectAsync(Station station, Auditory auditory, Subject subject, List<Guid> keys) =>
            Change(auditory.Id, subject, scan => scan.SubjectCode = subject.Code, keys);

        /// <summary>
        /// A page whose subject was not read takes the exam's.
        /// </summary>
        public Task<Auditory> ChangeBlankTypeAsync(Station station, Auditory auditory, Subject subject, List<Guid> keys, BlankBarcodeType blankType) =>
            Change(auditory.Id, subject, scan =>
            {
                scan.BlankType = blankType;
                // Subject code 0 marks a subject that was not read.
                scan.SubjectCode = scan.SubjectCode == 0 ? subject.Code : scan.SubjectCode;
            }, keys);

        public Task<Auditory> DeleteAsync(Station station, ExamView exam, Auditory auditory, List<Guid> keys) =>
            Change(auditory.Id, exam.Subject, l => l.Where(scan => !keys.Contains(scan.Id)).ToList());

        public Task<Auditory> DeleteAsync(Station station, ExamView exam, Auditory auditory, Guid key) =>
            DeleteAsync(station, exam, auditory, new List<Guid> { key });

        /// <summary>
        /// The staff room puts the station's forms first, by the room they came from.
        /// </summary>
        public Task<Auditory> OrderScansAsync(Station station, ExamView exam, Guid auditoryId, bool isStaff) =>
            Change(auditoryId, exam.Subject, l => isStaff ? StaffOrder(l) : l);

        /// <summary>
        /// Moves the station's forms scanned in a room to the exam's staff room.
        /// </summary>
        public Task<bool> MoveFormsToStaffAsync(Station station, ExamView exam, Auditory auditory) => Task.FromResult(_store.Change(s =>
        {
            // A form is any scan whose blank type shares a bit with ScanRules.StationForms.
            var forms = ScanRules.Scans(s, auditory.Id).Where(x => (x.BlankType & ScanRules.StationForms) != 0).ToList();
            if (!forms.Any())
                return false;
            // If the exam has no staff room yet, one is created with the staff code.
            var staff = s.Auditories.FirstOrDefault(a => a.ExamId == exam.Id && a.IsStaff);
            if (staff == null)
                s.Auditories.Add(staff = new Auditory { Id = Guid.NewGuid(), ExamId = exam.Id, Code = AuditoryCodes.Staff });
            // Numbering continues after the staff room's highest blank number; DefaultIfEmpty
            // makes an empty room start at 1. For example, if staff holds 1 to 5, two moved forms
            // become 6 and 7.
            var number = ScanRules.Scans(s, staff.Id).Select(x => x.BlankNumber).DefaultIfEmpty().Max();
            foreach (var form in forms)
            {
                form.AuditoryId = staff.Id;
                // A form that already records a room keeps it; otherwise it takes the room it is
                // moved from.
                form.AuditoryCode = form.AuditoryCode == 0 ? auditory.Code : form.AuditoryCode;
                form.BlankNumber = ++number;
            }
            // Both rooms are stored again: the staff room in its form order, and the source room
            // without the moved forms.
            ScanRules.Store(s, staff.Id, exam.Subject, StaffOrder);
            ScanRules.Store(s, auditory.Id, exam.Subject, l => l);
            return true;
        }));

        /// <summary>
        /// The identity order only stores the list again, which recomputes numbering, checks and
        /// statistic.
        /// </summary>
        public Task<Auditory> UpdateStatisticAsync(Station station, Auditory auditory, Subject subject) => Change(auditory.Id, subject, l => l);

        public List<Scan> CheckLinks(List<Scan> scans, Subject subject) => ScanRules.CheckLinks(scans, subject);

        /// <summary>
        /// Stores the room's scans in the order of the list.
        /// </summary>
        public Task UpdateScansAsync(Station station, ExamView exam, Auditory auditory, List<Scan> scans)
        {
            // Positions in the given list; a scan listed twice throws in ToDictionary.
            var order = scans.Select((scan, i) => new { scan.Id, i }).ToDictionary(x => x.Id, x => x.i);
            // Stored scans missing from the list get int.MaxValue and go to the end, and the
            // stable OrderBy keeps them in their current order.
            return Change(auditory.Id, exam.Subject, l => l.OrderBy(scan => order.TryGetValue(scan.Id, out var i) ? i : int.MaxValue).ToList());
        }

        public Task<RotationResult> RotateImageLeftAsync(ImageRotationArg arg) => Rotate(arg, -90);

        public Task<RotationResult> RotateImageRightAsync(ImageRotationArg arg) => Rotate(arg, 90);

        public Size ZoomIn(Size current, Size max = default) => ThumbnailSize.Larger(current, max);

        public Size ZoomOut(Size current, Size min = default) => ThumbnailSize.Smaller(current, min);

        /// <summary>
        /// Non-participant scans are ordered by their room code and participant scans go last; the
        /// stable sort keeps the order within each group.
        /// </summary>
        private static List<Scan> StaffOrder(List<Scan> scans) =>
            scans.OrderBy(scan => ScanRules.IsParticipant(scan) ? int.MaxValue : scan.AuditoryCode).ToList();

        private Task<RotationResult> Rotate(ImageRotationArg arg, int degrees) => Task.FromResult(_store.Change(s =>
        {
            var image = s.Scans.First(x => x.Id == arg.ImageId).Image;
            // The angle is built from the caller's CurrentRotation and kept within 0 to 359. For
            // example, 0 turned left gives -90 % 360 = -90, then +360 = 270. First throws if the
            // id is unknown.
            image.CurrentRotation = ((arg.CurrentRotation + degrees) % 360 + 360) % 360;
            return new RotationResult { Image = image.Data, CurrentRotation = image.CurrentRotation };
        }));

        private Task<Auditory> Change(Guid auditoryId, Subject subject, Action<Scan> change, List<Guid> keys) =>
            Change(auditoryId, subject, l =>
            {
                // A null key list changes no scan, but the room is still stored again.
                foreach (var scan in l.Where(x => keys?.Contains(x.Id) == true))
                    change(scan);
                return l;
            });

        private Task<Auditory> Change(Guid auditoryId, Subject subject, Func<List<Scan>, List<Scan>> order) =>
            Task.FromResult(_store.Change(s => ScanRules.Store(s, auditoryId, subject, order)));
    }
}

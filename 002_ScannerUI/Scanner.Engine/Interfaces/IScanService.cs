/*
 * Works on the scans of one room: reading scans and images, setting comment, subject and blank
 * type, deleting, ordering, moving forms to the staff room, updating statistics, rotating images
 * and sizing thumbnails. The scanner is kept per exam id through GetScanner and ChangeScanner.
 * Several edits take the station and room and return the updated Auditory.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading.Tasks;
using Kim.Common.Infrastructure.Enums;
using Scanner.Engine.Dto;

namespace Scanner.Engine.Interfaces
{
    /// <summary>
    /// The scans of a room and what the operator does with them.
    /// </summary>
    public interface IScanService
    {
        string GetScanner(Guid examId);

        void ChangeScanner(Guid examId, string scanner);

        Task<IEnumerable<Scan>> GetAuditoryScansAsync(Guid auditoryId, bool onlyWithErrors = false);

        Task<Scan> GetScanAsync(Guid scanId);

        Task<ScanImage> GetImageAsync(Guid scanId);

        string GetScanName(Scan scan, Subject subject);

        /// <summary>
        /// keys are the ids of the scans to change; the comment defaults to null.
        /// </summary>
        Task SetCommentAsync(Station station, Auditory auditory, Subject subject, List<Guid> keys, string comment = null);

        Task SetCurrentSubjectAsync(Station station, Auditory auditory, Subject subject, List<Guid> keys);

        Task<Auditory> ChangeBlankTypeAsync(Station station, Auditory auditory, Subject subject, List<Guid> keys, BlankBarcodeType blankType);

        Task<Auditory> DeleteAsync(Station station, ExamView exam, Auditory auditory, List<Guid> keys);

        /// <summary>
        /// The single-scan form of the DeleteAsync above.
        /// </summary>
        Task<Auditory> DeleteAsync(Station station, ExamView exam, Auditory auditory, Guid key);

        Task<Auditory> OrderScansAsync(Station station, ExamView exam, Guid auditoryId, bool isStaff);

        Task<bool> MoveFormsToStaffAsync(Station station, ExamView exam, Auditory auditory);

        Task<Auditory> UpdateStatisticAsync(Station station, Auditory auditory, Subject subject);

        List<Scan> CheckLinks(List<Scan> scans, Subject subject);

        Task UpdateScansAsync(Station station, ExamView exam, Auditory auditory, List<Scan> scans);

        /// <summary>
        /// The result carries the rotated image bytes and the rotation after the turn.
        /// </summary>
        Task<RotationResult> RotateImageLeftAsync(ImageRotationArg arg);

        Task<RotationResult> RotateImageRightAsync(ImageRotationArg arg);

        /// <summary>
        /// A default Size is Size.Empty, passed when no limit is given.
        /// </summary>
        Size ZoomIn(Size current, Size max = default);

        Size ZoomOut(Size current, Size min = default);
    }
}

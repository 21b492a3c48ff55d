using System;
using Scanner.Engine.Core.Auditory;

namespace Scanner.Engine.Dto
{
    /// <summary>
    /// A room of an exam. Code 7777 is the staff room (ШТАБ), code 10000 the test room of the
    /// technical preparation.
    /// </summary>
    public class Auditory
    {
        public Guid Id { get; set; }

        public Guid ExamId { get; set; }

        public int Code { get; set; }

        public int ParticipantCount { get; set; }

        public bool IsStaff => Code == AuditoryCodes.Staff;

        public bool IsTest => Code == AuditoryCodes.Test;

        /// <summary>
        /// A room is scanned once its participants are entered; the staff and test rooms need none.
        /// </summary>
        public bool ReadyToScan => IsStaff || IsTest || ParticipantCount > 0;

        public AuditoryStatistic Statistic { get; set; } = new AuditoryStatistic();

        public bool IgnoreNotifications { get; set; }

        public DateTime? ExportDateTime { get; set; }

        public bool CanExport { get; set; }

        public string ExportForbiddenReason { get; set; }

        public bool IsChecked { get; set; }
    }
}

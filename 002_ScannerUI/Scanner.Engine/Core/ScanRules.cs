using System;
using System.Collections.Generic;
using System.Linq;
using Kim.Common.Infrastructure.Enums;
using Scanner.Engine.Core.Serializer;
using Scanner.Engine.Dto;
using Scanner.Engine.Extensions;
using Scheduler.Core.Enums;

namespace Scanner.Engine.Core
{
    /// <summary>
    /// The rules of a room's scans: the faults of each page, the order of the participants' sets
    /// and the room's statistic. A participant's set is the blanks that share a barcode.
    /// </summary>
    internal static class ScanRules
    {
        public const BlankBarcodeType Participant = BlankBarcodeType.Registration | BlankBarcodeType.AnswerBlank1 |
            BlankBarcodeType.AnswerBlankAdditional | BlankBarcodeType.AnswerBlankAdditional2;

        /// <summary>
        /// The station's forms, which belong to the staff room.
        /// </summary>
        public const BlankBarcodeType StationForms = BlankBarcodeType.MarkersForm | BlankBarcodeType.AdvancedMarkersForm;

        public const BlankBarcodeType Forms = StationForms | BlankBarcodeType.AuditoryStatistics;

        private static readonly Dictionary<BadFormatType, string> Faults = new Dictionary<BadFormatType, string>
        {
            { BadFormatType.NoBarcode, "Бланк не распознан" },
            { BadFormatType.WrongSubject, "Бланк другого предмета" },
            { BadFormatType.WrongAuditory, "Бланк другой аудитории" },
            { BadFormatType.Duplicate, "Бланк отсканирован повторно" },
            { BadFormatType.WrongOrder, "Нарушен порядок бланков комплекта" }
        };

        public static BlankBarcodeType Mandatory(BlankSetType set) =>
            set == BlankSetType.Oms ? BlankBarcodeType.AnswerBlank1 : BlankBarcodeType.Registration | BlankBarcodeType.AnswerBlank1;

        public static IEnumerable<BlankBarcodeType> Flags(BlankBarcodeType types) =>
            Enum.GetValues(typeof(BlankBarcodeType)).Cast<BlankBarcodeType>().Where(t => (types & t) != 0);

        public static bool IsParticipant(Scan scan) => (scan.BlankType & Participant) != 0;

        public static bool InSet(Scan scan) => IsParticipant(scan) && !string.IsNullOrEmpty(scan.Barcode);

        public static List<IGrouping<string, Scan>> Sets(IEnumerable<Scan> scans) => scans.Where(InSet).GroupBy(s => s.Barcode).ToList();

        public static bool IsComplete(IEnumerable<Scan> set, BlankBarcodeType mandatory) =>
            (set.Aggregate((BlankBarcodeType)0, (types, s) => types | s.BlankType) & mandatory) == mandatory;

        /// <summary>
        /// Puts each set together at the place of its first blank, its blanks in type order.
        /// </summary>
        public static List<Scan> Link(List<Scan> scans)
        {
            var sets = scans.Where(InSet).ToLookup(s => s.Barcode);
            var result = new List<Scan>();
            foreach (var scan in scans.Where(s => !result.Contains(s)))
                result.AddRange(InSet(scan) ? sets[scan.Barcode].OrderBy(s => s.BlankType) : new[] { scan }.AsEnumerable());
            return result;
        }

        /// <summary>
        /// For a subject of linked sets, a blank after the registration blank must follow a blank
        /// of its own set of no later type.
        /// </summary>
        public static List<Scan> CheckLinks(List<Scan> scans, Subject subject)
        {
            for (var i = 0; i < scans.Count; i++)
            {
                var scan = scans[i];
                var previous = i > 0 ? scans[i - 1] : null;
                var wrong = subject.BlankSetType == BlankSetType.Linked && IsParticipant(scan) && scan.BlankType != BlankBarcodeType.Registration &&
                    !(previous != null && IsParticipant(previous) && previous.Barcode == scan.Barcode && previous.BlankType <= scan.BlankType);
                scan.BadFormat = wrong ? scan.BadFormat | BadFormatType.WrongOrder : scan.BadFormat & ~BadFormatType.WrongOrder;
                Mark(scan);
            }
            return scans;
        }

        /// <summary>
        /// Sets the faults of each page of a room, in its order.
        /// </summary>
        public static void Check(List<Scan> scans, Subject subject, Dto.Auditory auditory)
        {
            var seen = new HashSet<string>();
            foreach (var scan in scans)
            {
                var faults = BadFormatType.Norm;
                if (scan.BlankType == BlankBarcodeType.Bad || IsParticipant(scan) && string.IsNullOrEmpty(scan.Barcode))
                    faults |= BadFormatType.NoBarcode;
                if (IsParticipant(scan) && scan.SubjectCode != subject.Code)
                    faults |= BadFormatType.WrongSubject;
                if (scan.AuditoryCode != 0 && !auditory.IsStaff && !auditory.IsTest && scan.AuditoryCode != auditory.Code)
                    faults |= BadFormatType.WrongAuditory;
                if (InSet(scan) && scan.BlankType <= BlankBarcodeType.AnswerBlank1 && !seen.Add(scan.BlankType + scan.Barcode))
                    faults |= BadFormatType.Duplicate;
                scan.BadFormat = faults;
            }
            CheckLinks(scans, subject);
        }

        public static AuditoryStatistic Calculate(List<Scan> scans, Subject subject)
        {
            var sets = Sets(scans);
            var mandatory = Mandatory(subject.BlankSetType);
            return new AuditoryStatistic
            {
                All = scans.Count,
                Forms = Group(scans, Statistic.Forms, subject).Count(),
                Works = sets.Count,
                Incomplete = sets.Count(set => !IsComplete(set, mandatory)),
                Errors = Group(scans, Statistic.Errors, subject).Count(),
                Commented = Group(scans, Statistic.Commented, subject).Count()
            };
        }

        /// <summary>
        /// The scans counted in a statistic group of the room: the forms, the blanks of the sets,
        /// those of the incomplete sets, the pages with faults and no comment, the commented pages;
        /// All and Total are every scan.
        /// </summary>
        public static IEnumerable<Scan> Group(List<Scan> scans, Statistic group, Subject subject)
        {
            switch (group)
            {
                case Statistic.Forms:
                    return scans.Where(s => (s.BlankType & Forms) != 0);
                case Statistic.Works:
                    return scans.Where(InSet);
                case Statistic.Incomplete:
                    return Sets(scans).Where(set => !IsComplete(set, Mandatory(subject.BlankSetType))).SelectMany(set => set);
                case Statistic.Errors:
                    return scans.Where(s => (s.BadFormat & BadFormatType.Err) != 0 && (s.BadFormat & BadFormatType.Comment) == 0);
                case Statistic.Commented:
                    return scans.Where(s => (s.BadFormat & BadFormatType.Comment) != 0);
                default:
                    return scans;
            }
        }

        public static List<Scan> Scans(StationState state, Guid auditoryId) =>
            state.Scans.Where(s => s.AuditoryId == auditoryId).OrderBy(s => s.BlankNumber).ToList();

        /// <summary>
        /// Stores a room's scans in the order given, numbered and checked, and its statistic.
        /// </summary>
        public static Dto.Auditory Store(StationState state, Guid auditoryId, Subject subject, Func<List<Scan>, List<Scan>> order)
        {
            var auditory = state.Auditories.First(a => a.Id == auditoryId);
            var scans = order(Scans(state, auditoryId)).ChangeSequence();
            state.Scans.RemoveAll(s => s.AuditoryId == auditoryId);
            state.Scans.AddRange(scans);
            Check(scans, subject, auditory);
            auditory.Statistic = Calculate(scans, subject);
            return auditory;
        }

        /// <summary>
        /// The comment flag and the text shown on a page: its comment, else its faults.
        /// </summary>
        private static void Mark(Scan scan)
        {
            scan.BadFormat = string.IsNullOrEmpty(scan.Comment) ? scan.BadFormat & ~BadFormatType.Comment : scan.BadFormat | BadFormatType.Comment;
            var faults = Faults.Where(f => (scan.BadFormat & f.Key) != 0).Select(f => f.Value).ToList();
            scan.Attention = string.IsNullOrEmpty(scan.Comment) ? (faults.Any() ? string.Join("; ", faults) : null) : scan.Comment;
        }
    }
}

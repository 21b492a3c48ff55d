using System.Collections.Generic;
using System.Configuration;
using System.Linq;
using Kim.Common.Infrastructure.Enums;
using Scanner.Engine.Core;
using Scanner.Engine.Dto;
using Scanner.Engine.Extensions;
using Scanner.Engine.Interfaces;
using Scheduler.Core.Enums;

namespace Scanner.Engine.Services
{
    /// <summary>
    /// The blank types of a subject and the rooms' statistic. The settings "CanBeOtherSubject" and
    /// "IgnoreNotifications" (true or false, false when missing) switch for every room.
    /// </summary>
    public class StatisticService : IStatisticService
    {
        public bool CanBeOtherSubject => Setting("CanBeOtherSubject");

        public bool IgnoreNotifications => Setting("IgnoreNotifications");

        /// <summary>
        /// The scans of the group, in their order, counted as the room's statistic counts them.
        /// </summary>
        public IEnumerable<Scan> Calculate(List<Scan> scans, Statistic filter, Subject subject, bool isStaff) =>
            ScanRules.Group(scans, filter, subject).OrderBy(s => s.BlankNumber).ToList();

        /// <summary>
        /// Every participant's set of the room holds the subject's mandatory blanks.
        /// </summary>
        public bool IsFullSet(Auditory auditory) => auditory.Statistic?.Works > 0 && auditory.Statistic.Incomplete == 0;

        public BlankBarcodeType GetAllowedBlankTypes(Subject subject) => subject.BlankSetType.GetAllowedBlanks();

        public BlankBarcodeType GetMandatoryBlankTypes(Subject subject) => ScanRules.Mandatory(subject.BlankSetType);

        public FormStationCodes GetVedType(Subject subject) =>
            subject?.BlankSetType == BlankSetType.Oms ? FormStationCodes.GiaTestWorks
            : subject?.BlankSetType == BlankSetType.Oge ? FormStationCodes.GiaOgeWorks
            : FormStationCodes.GiaEgeWorks;

        private static bool Setting(string key) => bool.TryParse(ConfigurationManager.AppSettings[key], out var value) && value;
    }
}

/*
 * Declares the statistic contract for a room's forms: computing scans from a list under a
 * Statistic filter, subject and staff flag, checking whether a room holds a full set, and giving a
 * subject's allowed and mandatory blank types.
 */
using System.Collections.Generic;
using Kim.Common.Infrastructure.Enums;
using Scanner.Engine.Core;
using Scanner.Engine.Dto;

namespace Scanner.Engine.Interfaces
{
    /// <summary>
    /// The statistic of the forms of a room.
    /// </summary>
    public interface IStatisticService
    {
        bool CanBeOtherSubject { get; }

        bool IgnoreNotifications { get; }

        IEnumerable<Scan> Calculate(List<Scan> scans, Statistic filter, Subject subject, bool isStaff);

        bool IsFullSet(Auditory auditory);

        BlankBarcodeType GetAllowedBlankTypes(Subject subject);

        BlankBarcodeType GetMandatoryBlankTypes(Subject subject);

        FormStationCodes GetVedType(Subject subject);
    }
}

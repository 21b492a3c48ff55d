using System.Collections.Generic;
using System.Threading.Tasks;
using Kim.Common.Infrastructure.Enums;
using Scanner.Engine.Dto;

namespace Scanner.Engine.Interfaces
{
    /// <summary>
    /// The printed forms of the station; each returns the file it wrote.
    /// </summary>
    public interface IReportService
    {
        Task<string> BuildEndExamReport(Station station, ExamView exam, EndExamReason reason, string driver);

        Task<string> BuildActReport(Station station, ExamView exam, string driver);

        Task BuildExportNotificationReport(Dictionary<Auditory, IEnumerable<NotificationItem>> notifications, string fileName, Subject subject);

        Task<string> GenerateDbo2Act(Station station, string drive);
    }
}

using System;
using Kim.Common.Infrastructure.Enums;

namespace Scanner.Engine.Dto
{
    /// <summary>
    /// An exam of the station: one subject on one date.
    /// </summary>
    public class ExamView
    {
        public Guid Id { get; set; }

        public DateTime ExamDate { get; set; }

        public Subject Subject { get; set; }

        public string SubjectName => Subject?.Name;

        /// <summary>
        /// Set when the exam is ended; a closed exam is opened only through the access check.
        /// </summary>
        public EndExamReason? EndExamReason { get; set; }

        public bool Closed => EndExamReason != null;

        public string Info() => $"{ExamDate:dd.MM.yyyy} {Subject?.Code:00} - {SubjectName}";

        /// <summary>
        /// The exam's part of a file name: region_station_date_subject.
        /// </summary>
        public string FileName(Station station) => $"{station.Region:00}_{station.Ppe:0000}_{ExamDate:yyyyMMdd}_{Subject.Code:00}";
    }
}

/*
 * Builds the station's PDF reports with PdfReport, reading the stored state inside DataStore.Read
 * callbacks. Each report method writes its file into the given folder and returns the path as an
 * already completed task, so all the work runs on the caller's thread. The exam protocols share
 * one header.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Kim.Common.Infrastructure.Enums;
using Kim.Extension;
using Scanner.Engine.Core.Serializer;
using Scanner.Engine.Dto;
using Scanner.Engine.Interfaces;
using Scanner.Engine.Utils;

namespace Scanner.Engine.Services
{
    /// <summary>
    /// Writes the station's protocols and acts as PDF.
    /// </summary>
    public class ReportService : IReportService
    {
        /// <summary>
        /// Indexed by (int)NotificationState, so the enum's values must run 0, 1, 2 in this order;
        /// any other value throws IndexOutOfRangeException.
        /// </summary>
        private static readonly string[] States = { "Информация", "Предупреждение", "Ошибка" };

        private readonly DataStore _store;
        private readonly LogService _logService;

        public ReportService(DataStore store, LogService logService)
        {
            _store = store;
            _logService = logService;
        }

        /// <summary>
        /// The protocol of the exam with its rooms, and the station's logs beside it.
        /// </summary>
        public Task<string> BuildEndExamReport(Station station, ExamView exam, EndExamReason reason, string driver)
        {
            var report = Header("Протокол проведения экзамена", station, exam).Line($"Итог: {reason.GetDescription()}").Line("");
            // The lines are appended to the same report object inside the read; the value the
            // callback returns is not used.
            _store.Read(s =>
            {
                // Test rooms are left out and codes are padded to four digits, so room 7 prints as
                // "0007". The image count is taken from every stored scan with that room's id.
                foreach (var room in s.Auditories.Where(a => a.ExamId == exam.Id && !a.IsTest).OrderBy(a => a.Code))
                    report.Line($"Аудитория {room.Code:0000}: участников {room.ParticipantCount}, изображений {s.Scans.Count(scan => scan.AuditoryId == room.Id)}");
                return report;
            });
            // The zipped logs are written before the PDF, under the same file-name stem.
            File.WriteAllBytes(Path.Combine(driver, $"Журнал_{exam.FileName(station)}.zip"), _logService.ZipLogs());
            return Task.FromResult(report.Save(Path.Combine(driver, $"Протокол_{exam.FileName(station)}.pdf")));
        }

        /// <summary>
        /// The protocol of the technical preparation: the exam's check list.
        /// </summary>
        public Task<string> BuildActReport(Station station, ExamView exam, string driver)
        {
            // An exam with no stored check list is printed from a new ExamCheckList instead of
            // failing.
            var check = _store.Read(s => s.CheckLists.TryGetValue(exam.Id, out var c) ? c : new ExamCheckList());
            return Task.FromResult(Header("Протокол технической готовности", station, exam)
                .Line($"Сканер: {check.ScannerName ?? "не выбран"}")
                .Line($"Системные дата и время проверены: {YesNo(check.SystemDateTimeChecked)}")
                .Line($"Калибровка сканера выполнена: {YesNo(check.ScannerCalibrationCompleted)}")
                .Line($"Тестовое сканирование выполнено: {YesNo(check.TestScanCompleted)}")
                .Line($"Пакет сертификатов загружен: {YesNo(check.CertificatePackageLoaded)}")
                .Line($"Токен проверен: {YesNo(check.TokenChecked)}")
                .Save(Path.Combine(driver, $"Протокол_ТГ_{exam.FileName(station)}.pdf")));
        }

        public Task BuildExportNotificationReport(Dictionary<Auditory, IEnumerable<NotificationItem>> notifications, string fileName, Subject subject)
        {
            var report = new PdfReport("Уведомления по аудиториям").Line($"Предмет: {subject.Code:00} - {subject.Name}");
            // A room whose list of items is empty still gets its heading.
            foreach (var room in notifications.OrderBy(n => n.Key.Code))
            {
                report.Line("").Line($"Аудитория {room.Key.Code:0000}");
                foreach (var item in room.Value)
                    report.Line($"{States[(int)item.State]}: {item.Message}");
            }
            report.Save(fileName);
            return Task.CompletedTask;
        }

        /// <summary>
        /// The act of the DBO No.2 print runs: each run's count and the numbers' outcome.
        /// </summary>
        public Task<string> GenerateDbo2Act(Station station, string drive)
        {
            var report = new PdfReport("Акт печати дополнительных бланков ответов №2")
                .Line($"Регион: {station.Region:00}, ППЭ: {station.Ppe:0000}").Line($"Дата: {DateTime.Now:dd.MM.yyyy HH:mm}");
            _store.Read(s =>
            {
                report.Line($"Ключ: {Path.GetFileName(s.Dbo2.Key?.FileName) ?? "не загружен"}");
                // Print runs are numbered from 1 in their stored order, so the third session
                // prints as "Печать №3".
                foreach (var (session, run) in s.Dbo2.Sessions.Select((session, i) => (session, i + 1)))
                {
                    var numbers = s.Dbo2.Numbers.Where(n => n.SessionId == session.SessionId).ToList();
                    report.Line("").Line($"Печать №{run}: {session.Count} экз.");
                    // One line is written for each of the three statuses, even when nothing
                    // follows the colon; numbers with any other status are not listed.
                    foreach (var status in new[] { Dbo2NumberStatus.Success, Dbo2NumberStatus.Reject, Dbo2NumberStatus.Printed })
                        report.Line($"{(status == Dbo2NumberStatus.Success ? "Успешно" : status == Dbo2NumberStatus.Reject ? "Забраковано" : "Без отметки")}: " +
                                    string.Join(", ", numbers.Where(n => n.Status == status).Select(n => n.Number)));
                }
                return report;
            });
            // The time is read again here, so it can differ from the date printed in the act. The
            // seconds in the name keep acts made at different seconds from overwriting each other.
            return Task.FromResult(report.Save(Path.Combine(drive, $"Акт_ДБО2_{station.Region:00}_{station.Ppe:0000}_{DateTime.Now:yyyyMMdd_HHmmss}.pdf")));
        }

        private static PdfReport Header(string title, Station station, ExamView exam) => new PdfReport(title)
            .Line($"Регион: {station.Region:00}, ППЭ: {station.Ppe:0000}")
            .Line($"Экзамен: {exam.Info()}")
            .Line($"Дата формирования: {DateTime.Now:dd.MM.yyyy HH:mm}");

        /// <summary>
        /// A null value, meaning the step was never recorded, prints as "нет".
        /// </summary>
        private static string YesNo(bool? value) => value == true ? "да" : "нет";
    }
}

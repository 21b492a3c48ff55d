/*
 * Builds the result tree of a test scan from the scans handed in. Blank sets come from
 * ScanRules.Sets. Each check becomes a child node holding the ids of the scans it concerns. The
 * children are inserted in a fixed order, with one node for each mandatory blank type placed after
 * the recognition check.
 */
using System.Collections.Generic;
using System.Linq;
using Kim.Common.Infrastructure.Enums;
using Kim.Extension;
using Kim.ValidationMessage.Enums;
using Scanner.Engine.Core;
using Scanner.Engine.Dto;
using Scanner.Engine.Dto.TestScans;
using Scanner.Engine.Interfaces;

namespace Scanner.Engine.Services
{
    /// <summary>
    /// The checks of a test scan: pages scanned and recognized, the mandatory blanks, the subject
    /// and the participants' sets. A check fails with the scans it concerns; the root takes the
    /// worst state of its checks.
    /// </summary>
    public class TestScanService : ITestScanService
    {
        public TestScanStatistic GetStatistic(Station station, ExamView exam, IEnumerable<Scan> scans, BlankBarcodeType mandatoryBlanks)
        {
            var list = scans.ToList();
            var sets = ScanRules.Sets(list);
            // The first check fails only on an empty list; the others fail when their filter finds
            // any scan. A wrong subject and incomplete sets give only warnings.
            var checks = new List<TreeViewNode>
            {
                Check("Изображения", list.Count == 0, CheckRuleResult.CriticalFailed, "Нет отсканированных изображений.", list),
                Check("Распознавание бланков", list.Where(s => s.BlankType == BlankBarcodeType.Bad), CheckRuleResult.CriticalFailed, "Не распознано бланков"),
                Check("Предмет", list.Where(s => ScanRules.IsParticipant(s) && s.SubjectCode != exam.Subject.Code), CheckRuleResult.WarningFailed, "Бланков другого предмета"),
                Check("Комплекты бланков", sets.Where(set => !ScanRules.IsComplete(set, mandatoryBlanks)).SelectMany(set => set), CheckRuleResult.WarningFailed, "Бланков в неполных комплектах")
            };
            // Inserted at index 2, after the pages and recognition checks. For example, with two
            // mandatory types these become children 2 and 3, and the subject and set checks move
            // to 4 and 5. A type fails when no scan has exactly that type.
            checks.InsertRange(2, ScanRules.Flags(mandatoryBlanks).Select(type => Check(type.GetDescription(), list.All(s => s.BlankType != type),
                CheckRuleResult.CriticalFailed, $"Не отсканирован {type.GetDescription().ToLower()}.", list.Where(s => s.BlankType == type))));
            // Max takes the highest CheckRuleResult value among the children.
            var root = new TreeViewNode
            {
                Name = "Тестовое сканирование",
                State = checks.Max(c => c.State),
                ScanIds = list.Select(s => s.Id).ToList(),
                Children = checks
            };
            // Rooms are counted by distinct non-zero room codes, and works by the number of blank
            // sets.
            return new TestScanStatistic
            {
                Roots = { root },
                AuditoryCount = list.Where(s => s.AuditoryCode != 0).Select(s => s.AuditoryCode).Distinct().Count(),
                WorksCount = sets.Count
            };
        }

        private static TreeViewNode Check(string name, IEnumerable<Scan> faulty, CheckRuleResult failure, string message)
        {
            var scans = faulty.ToList();
            // The count is appended to the message, for example "Не распознано бланков: 3."
            return Check(name, scans.Any(), failure, $"{message}: {scans.Count}.", scans);
        }

        /// <summary>
        /// A passed check has no message but still keeps its scan ids, so the first check passes
        /// while listing every scan.
        /// </summary>
        private static TreeViewNode Check(string name, bool failed, CheckRuleResult failure, string message, IEnumerable<Scan> scans) => new TreeViewNode
        {
            Name = name,
            State = failed ? failure : CheckRuleResult.Successfull,
            Message = failed ? message : null,
            ScanIds = scans.Select(s => s.Id).ToList()
        };
    }
}

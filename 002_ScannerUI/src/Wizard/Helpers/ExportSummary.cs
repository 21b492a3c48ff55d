using System.Collections.Generic;
using System.Linq;
using System.Text;
using Kim.Common.Infrastructure.Enums;
using Scanner.Engine.Dto;
using Scanner.Engine.Extensions;

namespace Scanner.UI.Wizard.Helpers
{
    /// <summary>
    /// What an export is about to write, shown to the user before it starts: the rooms exported
    /// with their counts and remarks, the rooms left out and the blanks of the exam.
    /// </summary>
    public class ExportSummary
    {
        private readonly string _text;

        private ExportSummary(string text) => _text = text;

        public static ExportSummary Build(List<Auditory> exporting, List<Auditory> all, BlankBarcodeType allowedBlanks,
            Dictionary<Auditory, IEnumerable<NotificationItem>> notifications)
        {
            var text = new StringBuilder();
            text.AppendLine($"Экспортируется аудиторий: {exporting.Count} из {all.Count}.");
            foreach (var auditory in exporting)
            {
                text.AppendLine($"Аудитория {Name(auditory)}: работ {auditory.Statistic?.Works ?? 0}, изображений {auditory.Statistic?.All ?? 0}.");
                if (notifications.TryGetValue(auditory, out var items))
                    foreach (var item in items)
                        text.AppendLine("    " + item.Message);
            }

            var skipped = all.Except(exporting).Select(Name).ToList();
            if (skipped.Any())
                text.AppendLine("Не экспортируются: " + string.Join(", ", skipped) + ".");
            text.Append("Бланки экзамена: " + allowedBlanks.Describe() + ".");
            return new ExportSummary(text.ToString());
        }

        private static string Name(Auditory auditory) => auditory.IsStaff ? "Штаб" : $"{auditory.Code:0000}";

        public override string ToString() => _text;
    }
}

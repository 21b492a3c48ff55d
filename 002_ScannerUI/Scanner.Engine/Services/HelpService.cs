/*
 * Composes a plain-text instruction of what to scan for a subject, with blank descriptions from
 * ScanRules. The staff text lists only the station forms; the room text lists the participant's
 * mandatory set, the allowed blanks without the forms, linking steps for linked sets and the forms
 * moved to staff.
 */
using System.Text;
using Scanner.Engine.Core;
using Scanner.Engine.Dto;
using Scanner.Engine.Extensions;
using Scanner.Engine.Interfaces;
using Scheduler.Core.Enums;

namespace Scanner.Engine.Services
{
    /// <summary>
    /// What to scan, from the subject's blank set.
    /// </summary>
    public class HelpService : IHelpService
    {
        public string GetHelp(Subject subject, bool isStaff)
        {
            var help = new StringBuilder($"Экзамен: {subject.Code:00} - {subject.Name}.").AppendLine();
            if (isStaff)
                return help.AppendLine($"В штабе сканируются формы ППЭ: {ScanRules.Forms.Describe()}.")
                    .AppendLine("Формы упорядочиваются по аудиториям.").ToString();
            help.AppendLine($"Комплект бланков участника: {ScanRules.Mandatory(subject.BlankSetType).Describe()}.")
                .AppendLine($"Допустимые бланки: {(subject.BlankSetType.GetAllowedBlanks() & ~ScanRules.Forms).Describe()}.")
                .AppendLine("Бланки одного комплекта имеют общий штрихкод.");
            if (subject.BlankSetType == BlankSetType.Linked)
                help.AppendLine("Бланки комплекта сканируются подряд, начиная с бланка регистрации; команда «Связать» собирает комплекты.");
            return help.AppendLine($"Формы ППЭ ({ScanRules.StationForms.Describe()}), отсканированные в аудитории, переносятся в штаб.").ToString();
        }
    }
}

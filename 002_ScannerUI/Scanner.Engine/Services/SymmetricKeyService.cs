using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Kim.Extension;
using Kim.ValidationMessage.Enums;
using Scanner.Engine.Core;
using Scanner.Engine.Core.Serializer;
using Scanner.Engine.Dto;
using Scanner.Engine.Interfaces;
using Scheduler.Core.Enums;

namespace Scanner.Engine.Services
{
    /// <summary>
    /// Loads the access key of an exam's materials. A key file (JSON) names the region, station,
    /// exam date, subject and rooms it is issued for; a key by password is the file of key
    /// passwords of an exam date (<see cref="SavePasswordService"/>) holding a valid password of
    /// the exam's subject. A new key needs a new token check.
    /// </summary>
    public class SymmetricKeyService : ISymmetricKeyService
    {
        private const string Loaded = "Ключ доступа к ЭМ успешно загружен.";

        private readonly DataStore _store;

        public SymmetricKeyService(DataStore store)
        {
            _store = store;
        }

        public Task<IEnumerable<CheckItem>> LoadKeyAsync(Station station, ExamView exam, string fileName)
        {
            var key = ExamFile.Read<ExamFile>(fileName);
            if (key?.Auditories == null)
                return Result(Error("Файл не является ключом доступа к ЭМ."));
            var errors = key.Mismatches(station, exam).Select(m => Error($"Ключ доступа к ЭМ выдан для другого {m}.")).ToArray();
            return errors.Any() ? Result(errors) : SetKey(exam.Id, key.Auditories.Select(a => a.Code).ToList());
        }

        /// <summary>
        /// The password of the exam's subject starts with its check code, then the subject code.
        /// </summary>
        public Task<IEnumerable<CheckItem>> LoadKeyByPasswordAsync(ExamView exam, BlankSetType blankSetType, string fileName)
        {
            var passwords = ExamFile.Read<List<KeyPasswordDto>>(fileName);
            if (passwords == null)
                return Result(Error("Файл не является ключом по паролю."));
            var password = passwords.FirstOrDefault(p => p.ExamDate == exam.ExamDate.Date && p.SubjectCode == exam.Subject.Code)?.Password;
            if (password == null)
                return Result(Error($"В ключе нет пароля для экзамена {exam.Info()}."));
            if (password.Length <= 4 || !string.Equals(password.Substring(2).EAN(), password.Substring(0, 2), StringComparison.OrdinalIgnoreCase))
                return Result(Error($"Неверный пароль для экзамена {exam.Info()}."));
            return SetKey(exam.Id, null);
        }

        public Task SetTokenCheckedAsync(Guid examId, bool isChecked) => Task.FromResult(_store.Change(s => State(s, examId).TokenChecked = isChecked));

        internal static KeyAndJournalsState State(StationState s, Guid examId) =>
            s.KeyStates.TryGetValue(examId, out var state) ? state : s.KeyStates[examId] = new KeyAndJournalsState();

        private Task<IEnumerable<CheckItem>> SetKey(Guid examId, List<int> auditories)
        {
            _store.Change(s =>
            {
                var state = State(s, examId);
                state.KeyLoaded = true;
                state.TokenChecked = false;
                return state.KeyAuditories = auditories;
            });
            return Result(new CheckItem { Result = CheckRuleResult.OK, Message = Loaded });
        }

        private static CheckItem Error(string message) => new CheckItem { Result = CheckRuleResult.Error, Message = message };

        private static Task<IEnumerable<CheckItem>> Result(params CheckItem[] items) => Task.FromResult<IEnumerable<CheckItem>>(items);
    }
}

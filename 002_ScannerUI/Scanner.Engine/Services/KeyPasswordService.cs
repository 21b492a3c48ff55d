/*
 * Stores key passwords per exam date in the data store. Dates are compared by day only, lookups
 * ignore case, saved passwords are upper-cased, and the subject code is taken from the password's
 * third and fourth characters.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using Scanner.Engine.Core.Serializer;
using Scanner.Engine.Dto;

namespace Scanner.Engine.Services
{
    /// <summary>
    /// The key passwords entered for an exam date. A password starts with its two-character check
    /// code followed by the two-digit code of its subject.
    /// </summary>
    public class KeyPasswordService
    {
        private readonly DataStore _store;

        public KeyPasswordService(DataStore store)
        {
            _store = store;
        }

        public Task<KeyPasswordDto[]> GetPasswords(DateTime examDate) => Task.FromResult(_store.Read(s =>
            s.Passwords.Where(p => p.ExamDate == examDate.Date).OrderBy(p => p.SubjectCode).ToArray()));

        public Task<bool> HasPassword(DateTime examDate, string password) => Task.FromResult(_store.Read(s =>
            s.Passwords.Any(p => p.ExamDate == examDate.Date && string.Equals(p.Password, password, StringComparison.OrdinalIgnoreCase))));

        public Task SetPassword(DateTime examDate, string password) => Task.FromResult(_store.Change(s =>
        {
            var subjectCode = 0;
            // E.g. AB07XYZ gives 7; shorter or non-numeric text leaves 0, since a failed TryParse
            // writes 0.
            if (password.Length >= 4)
                int.TryParse(password.Substring(2, 2), out subjectCode);
            // No duplicate check here; HasPassword lets callers test before adding.
            var dto = new KeyPasswordDto { Id = Guid.NewGuid(), ExamDate = examDate.Date, SubjectCode = subjectCode, Password = password.ToUpper() };
            s.Passwords.Add(dto);
            return dto;
        }));

        public Task Delete(Guid id) => Task.FromResult(_store.Change(s => s.Passwords.RemoveAll(p => p.Id == id)));
    }
}

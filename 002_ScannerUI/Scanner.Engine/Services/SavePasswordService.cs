using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Scanner.Engine.Core;
using Scanner.Engine.Core.Serializer;
using Scanner.Engine.Events;

namespace Scanner.Engine.Services
{
    /// <summary>
    /// Saves the key passwords of an exam date to the file of the key by password
    /// (Keys\KeyByPassword_yyyyMMdd.dat in the data folder).
    /// </summary>
    public class SavePasswordService
    {
        private readonly DataStore _store;

        public SavePasswordService(DataStore store)
        {
            _store = store;
        }

        /// <summary>
        /// Asked when subjects of the date have no password; the answer decides whether to save.
        /// </summary>
        public event ValidateQuestionHandler OnValidateQuestion;

        public async Task<bool> Validate(DateTime examDate)
        {
            var entered = _store.Read(s => s.Passwords.Where(p => p.ExamDate == examDate.Date).Select(p => p.SubjectCode).ToList());
            var missing = ReferenceData.Current.ExamDates.Where(d => d.Date == examDate.Date)
                .SelectMany(d => d.Subjects).Except(entered).Select(c => (long)c).ToList();
            if (!missing.Any())
                return true;
            return OnValidateQuestion != null && await OnValidateQuestion(missing);
        }

        public Task Save(DateTime examDate)
        {
            var folder = Path.Combine(_store.Folder, "Keys");
            Directory.CreateDirectory(folder);
            var passwords = _store.Read(s => s.Passwords.Where(p => p.ExamDate == examDate.Date).ToList());
            File.WriteAllText(Path.Combine(folder, $"KeyByPassword_{examDate:yyyyMMdd}.dat"), JsonConvert.SerializeObject(passwords, DataStore.Settings));
            return Task.CompletedTask;
        }
    }
}

/*
 * Loads an exam's print journals in two passes. Each file is first sorted into wrong format, wrong
 * exam, unused (nothing printed) or usable, and every journal of a print station that appears more
 * than once is dropped. Then, inside one store change, the usable journals register their print
 * stations in the exam's key state, create missing rooms and set their participant counts. The
 * room codes that the key does not cover are returned with the result.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Kim.ValidationMessage.Enums;
using Scanner.Engine.Core;
using Scanner.Engine.Core.Serializer;
using Scanner.Engine.Dto;
using Scanner.Engine.Interfaces;

namespace Scanner.Engine.Services
{
    /// <summary>
    /// Loads the print journals of an exam: one file (JSON) per print station, naming the exam
    /// and the materials printed for each room. A loaded journal sets the room's participants.
    /// </summary>
    public class JournalService : IJournalService
    {
        private readonly DataStore _store;

        public JournalService(DataStore store)
        {
            _store = store;
        }

        public Task<LoadPrintJoutnalsResult> LoadJournalAsync(Station station, ExamView exam, List<string> files)
        {
            var result = new LoadPrintJoutnalsResult { TotalFiles = files.Count };
            var journals = new List<ExamFile>();
            var notUsed = new List<string>();
            foreach (var file in files)
            {
                var journal = ExamFile.Read<ExamFile>(file);
                if (journal?.Auditories == null || string.IsNullOrEmpty(journal.PrintStation))
                    result.HasWrongFormat = true;
                else if (journal.Mismatches(station, exam).Any())
                    result.HasWrongExam = true;
                else if (journal.Auditories.All(a => a.Printed == 0))
                    notUsed.Add(Path.GetFileName(file));
                else
                    journals.Add(journal);
            }
            // All journals of a repeated print station are dropped, not only the extra copies, and
            // HasDuplicates reports it.
            var duplicates = journals.GroupBy(j => j.PrintStation).Where(g => g.Count() > 1).SelectMany(g => g).ToList();
            result.HasDuplicates = duplicates.Any();
            journals = journals.Except(duplicates).ToList();
            result.NotUsedPrintStation = notUsed;
            result.LoadedFiles = journals.Count;
            // OK only when every file loaded; an unused or duplicate file also gives Error, e.g. 5
            // files with one unused load 4 of 5.
            result.Result = result.LoadedFiles == result.TotalFiles ? CheckRuleResult.OK : CheckRuleResult.Error;

            result.ExceptKeyAuditories = _store.Change(s =>
            {
                var state = SymmetricKeyService.State(s, exam.Id);
                foreach (var journal in journals)
                {
                    // Print stations accumulate across calls, so loading the same journal again
                    // does not raise JournalsLoadedCount.
                    if (!state.PrintStations.Contains(journal.PrintStation))
                        state.PrintStations.Add(journal.PrintStation);
                    foreach (var printed in journal.Auditories.Where(a => a.Printed > 0))
                    {
                        // A room missing for this exam is created by code with a new Id.
                        var auditory = s.Auditories.FirstOrDefault(a => a.ExamId == exam.Id && a.Code == printed.Code);
                        if (auditory == null)
                            s.Auditories.Add(auditory = new Auditory { Id = Guid.NewGuid(), ExamId = exam.Id, Code = printed.Code });
                        // Overwritten, not added: when two journals list the same room, the later
                        // one in the list wins.
                        auditory.ParticipantCount = printed.Printed;
                    }
                }
                state.JournalsLoadedCount = state.PrintStations.Count;
                // With no key rooms recorded (null) nothing is returned; otherwise each journal
                // room code absent from the key is listed once, including rooms with nothing
                // printed.
                return journals.SelectMany(j => j.Auditories).Select(a => a.Code)
                    .Where(code => state.KeyAuditories != null && !state.KeyAuditories.Contains(code)).Distinct().ToList();
            });
            return Task.FromResult(result);
        }
    }
}

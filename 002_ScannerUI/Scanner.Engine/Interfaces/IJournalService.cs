/*
 * Loads print journal files for one exam of the station and sums up the outcome.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using Scanner.Engine.Dto;

namespace Scanner.Engine.Interfaces
{
    public interface IJournalService
    {
        Task<LoadPrintJoutnalsResult> LoadJournalAsync(Station station, ExamView exam, List<string> files);
    }
}

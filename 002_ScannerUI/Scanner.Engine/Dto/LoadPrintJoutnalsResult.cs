/*
 * The outcome of one LoadJournalAsync call: the overall result, how many of the given files
 * loaded, and which kinds of refusal occurred.
 */
using System.Collections.Generic;
using Kim.ValidationMessage.Enums;

namespace Scanner.Engine.Dto
{
    /// <summary>
    /// The result of loading print journals.
    /// </summary>
    public class LoadPrintJoutnalsResult
    {
        public CheckRuleResult Result { get; set; }

        public int LoadedFiles { get; set; }

        public int TotalFiles { get; set; }

        public bool HasWrongFormat { get; set; }

        public bool HasWrongExam { get; set; }

        public bool HasDuplicates { get; set; }

        /// <summary>
        /// Null unless set, while NotUsedPrintStation starts as an empty array.
        /// </summary>
        public IEnumerable<int> ExceptKeyAuditories { get; set; }

        public IEnumerable<string> NotUsedPrintStation { get; set; } = new string[0];
    }
}

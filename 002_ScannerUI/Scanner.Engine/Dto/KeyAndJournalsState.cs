using System.Collections.Generic;

namespace Scanner.Engine.Dto
{
    /// <summary>
    /// What of the exam's access key and print journals is loaded.
    /// </summary>
    public class KeyAndJournalsState
    {
        public bool KeyLoaded { get; set; }

        public bool TokenChecked { get; set; }

        public bool JournalsLoaded => JournalsLoadedCount > 0;

        public int JournalsLoadedCount { get; set; }

        /// <summary>
        /// The rooms of the loaded key; null for a key by password, which names none.
        /// </summary>
        public List<int> KeyAuditories { get; set; }

        /// <summary>
        /// The print stations whose journals are loaded.
        /// </summary>
        public List<string> PrintStations { get; set; } = new List<string>();
    }
}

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
    }
}

namespace Scanner.UI.Dto
{
    /// <summary>
    /// A row of the reconciliation: the counts of one room's package file.
    /// </summary>
    public class VerificationAuditoriumItem
    {
        public int AuditoriumCode { get; set; }

        public int RegistrationCount { get; set; }

        public int Blank1Count { get; set; }

        public int Blank2Sh1Count { get; set; }

        public int Blank2Sh2Count { get; set; }

        public int DopBlankCount { get; set; }

        public int ParticipantCount { get; set; }

        public int Absence { get; set; }

        public int Aborted { get; set; }

        public int Deleted { get; set; }

        public string FileName { get; set; }
    }
}

namespace Scanner.Engine.Dto
{
    /// <summary>
    /// Counts of the forms scanned in a room.
    /// </summary>
    public class AuditoryStatistic
    {
        public int All { get; set; }

        /// <summary>
        /// Station forms (with markers, the room's statistic).
        /// </summary>
        public int Forms { get; set; }

        /// <summary>
        /// Participants' sets of blanks, one a barcode.
        /// </summary>
        public int Works { get; set; }

        /// <summary>
        /// Sets that lack a mandatory blank of the subject.
        /// </summary>
        public int Incomplete { get; set; }

        /// <summary>
        /// Pages with a fault of the scanned sequence and no comment.
        /// </summary>
        public int Errors { get; set; }

        public int Commented { get; set; }
    }
}

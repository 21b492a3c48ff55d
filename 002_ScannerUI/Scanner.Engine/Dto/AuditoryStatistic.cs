namespace Scanner.Engine.Dto
{
    /// <summary>
    /// Counts of the forms scanned in a room.
    /// </summary>
    public class AuditoryStatistic
    {
        public int All { get; set; }
    }
}

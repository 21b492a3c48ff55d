namespace Scanner.Engine.Core
{
    /// <summary>
    /// How a region runs its exams.
    /// </summary>
    public class RegionSource
    {
        public int Region { get; set; }

        public bool IsOgePlus { get; set; }

        public bool ScanInAuditory { get; set; }
    }
}

namespace Scanner.Engine.Dto
{
    /// <summary>
    /// The exam station (ППЭ): its region and station code.
    /// </summary>
    public class Station
    {
        public int? Region { get; set; }

        public int? Ppe { get; set; }

        public bool CanChangeRegion { get; set; }

        /// <summary>
        /// A station needs a region and a station code.
        /// </summary>
        public bool IsValid() => Region > 0 && Ppe > 0;
    }
}

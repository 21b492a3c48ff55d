using System;

namespace Scanner.Engine.Dto
{
    /// <summary>
    /// One print run of DBO No.2 blanks.
    /// </summary>
    public class PrintStatistic
    {
        public Guid SessionId { get; set; }

        public int Count { get; set; }
    }
}

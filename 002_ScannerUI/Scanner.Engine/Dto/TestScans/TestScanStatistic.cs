using System.Collections.Generic;

namespace Scanner.Engine.Dto.TestScans
{
    /// <summary>
    /// The result of a test scan: its check tree and counts.
    /// </summary>
    public class TestScanStatistic
    {
        public List<TreeViewNode> Roots { get; set; } = new List<TreeViewNode>();

        public int AuditoryCount { get; set; }

        public int WorksCount { get; set; }
    }
}

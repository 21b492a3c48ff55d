using System;
using System.Collections.Generic;
using Kim.ValidationMessage.Enums;

namespace Scanner.Engine.Dto.TestScans
{
    /// <summary>
    /// A check of the test scan, with the scans it concerns and its sub-checks.
    /// </summary>
    public class TreeViewNode
    {
        public string Name { get; set; }

        public CheckRuleResult State { get; set; }

        public string Message { get; set; }

        public List<Guid> ScanIds { get; set; } = new List<Guid>();

        public List<TreeViewNode> Children { get; set; } = new List<TreeViewNode>();
    }
}

/*
 * An exam subject; its BlankSetType decides which blank types are allowed.
 */
using Scheduler.Core.Enums;

namespace Scanner.Engine.Dto
{
    public class Subject
    {
        public int Code { get; set; }

        public string Name { get; set; }

        public BlankSetType BlankSetType { get; set; }
    }
}

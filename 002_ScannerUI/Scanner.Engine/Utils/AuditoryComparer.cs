using System.Collections.Generic;
using Scanner.Engine.Dto;

namespace Scanner.Engine.Utils
{
    /// <summary>
    /// Orders the rooms by code, with the staff room last.
    /// </summary>
    public class AuditoryComparer : IComparer<Auditory>
    {
        public int Compare(Auditory x, Auditory y)
        {
            var byStaff = x.IsStaff.CompareTo(y.IsStaff);
            return byStaff != 0 ? byStaff : x.Code.CompareTo(y.Code);
        }
    }
}

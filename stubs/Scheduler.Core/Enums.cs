// Stand-in for the maker's Scheduler.Core library: the exam enums that the station reads from its settings and subjects.
namespace Scheduler.Core.Enums
{
    public enum ExamType
    {
        Outer,
        Inner,
    }

    /// <summary>The set of blanks a subject is written on.</summary>
    public enum BlankSetType
    {
        Ege,
        Oge,
        Oms,
        Linked,
        UseStationPrint,
    }
}

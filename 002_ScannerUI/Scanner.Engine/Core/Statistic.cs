namespace Scanner.Engine.Core
{
    /// <summary>
    /// The statistic group by which the scans of a room are filtered: All and Total are every
    /// scan, the others the scans counted in the room's counter of that name.
    /// </summary>
    public enum Statistic
    {
        All,
        Total,
        Forms,
        Works,
        Incomplete,
        Errors,
        Commented
    }
}

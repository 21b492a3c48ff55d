namespace Scanner.Engine.Core
{
    /// <summary>
    /// The statistic group by which the scans of a room are filtered.
    /// </summary>
    public enum Statistic
    {
        All,
        Total
    }
}

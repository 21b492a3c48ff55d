namespace Scanner.WpfUtils.Resources
{
    /// <summary>
    /// Texts of the auditory list; the view shows none from code, so it holds none.
    /// </summary>
    public class AuditoryListView
    {
    }
}

namespace Scanner.WpfUtils.Resources
{
    /// <summary>
    /// Texts of the folder revision dialog; the view shows none from code, so it holds none.
    /// </summary>
    public class RevisionView
    {
    }
}

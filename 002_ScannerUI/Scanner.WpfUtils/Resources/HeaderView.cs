namespace Scanner.WpfUtils.Resources
{
    /// <summary>
    /// Texts of the header above the wizard steps.
    /// </summary>
    public class HeaderView
    {
    }
}

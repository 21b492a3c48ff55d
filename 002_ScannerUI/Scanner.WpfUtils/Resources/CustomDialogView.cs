namespace Scanner.WpfUtils.Resources
{
    /// <summary>
    /// Texts of the message dialog; the view shows none from code, so it holds none.
    /// </summary>
    public class CustomDialogView
    {
    }
}

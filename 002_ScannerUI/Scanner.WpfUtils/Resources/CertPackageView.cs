namespace Scanner.WpfUtils.Resources
{
    /// <summary>
    /// Texts of the certificate package dialog; the view shows none from code, so it holds none.
    /// </summary>
    public class CertPackageView
    {
    }
}

namespace Scanner.WpfUtils.Resources
{
    /// <summary>
    /// Texts of the scanning step.
    /// </summary>
    public class ScanView
    {
        public string Description => "Отсканируйте бланки участников экзамена по аудиториям.";
    }
}

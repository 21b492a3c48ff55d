namespace Scanner.WpfUtils.Resources
{
    /// <summary>
    /// Texts of the end-of-exam dialog.
    /// </summary>
    public class EndExamView
    {
        public string ProtocolSavedMgs => "Протокол проведения экзамена сохранён.";
    }
}

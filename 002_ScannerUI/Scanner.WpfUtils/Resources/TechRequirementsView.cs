namespace Scanner.WpfUtils.Resources
{
    /// <summary>
    /// Texts of the technical preparation step.
    /// </summary>
    public class TechRequirementsView
    {
        public string ProtocolSavedText => "Протокол технической готовности сохранён.";
    }
}

namespace Scanner.WpfUtils.Resources
{
    /// <summary>
    /// Texts of the step that loads the access key and the print journals.
    /// </summary>
    public class LoadKeyAndJournalsView
    {
        public string Description => "Загрузите ключ доступа к материалам экзамена и журналы печати, затем проверьте токен.";

        public string NeedRefreshTokenMsg => "Необходимо загрузить ключ и проверить токен";

        public string TokenCheckedMsg => "Ключ загружен, токен проверен";
    }
}

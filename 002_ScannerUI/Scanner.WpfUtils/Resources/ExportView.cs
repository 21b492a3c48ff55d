namespace Scanner.WpfUtils.Resources
{
    /// <summary>
    /// Texts of the export step; the print step shows its token texts too.
    /// </summary>
    public class ExportView
    {
        public string NeedRefreshTokenMsg => "Необходимо проверить токен";

        public string TokenChecked => "Токен проверен";

        public string Attention => "Не извлекайте токен до завершения экспорта";

        /// <summary>
        /// {0} is the kind of the exam's statements.
        /// </summary>
        public string InfoMsg => "Будут выгружены бланки и ведомости ({0}) всех аудиторий экзамена";
    }
}

namespace Scanner.WpfUtils.Resources
{
    /// <summary>
    /// Texts of the dialog that opens a closed exam.
    /// </summary>
    public class ClosedExamAccessView
    {
        public string NeedRefreshTokenMsg => "Необходимо проверить токен";

        public string TokenCheckedMsg => "Токен проверен";
    }
}

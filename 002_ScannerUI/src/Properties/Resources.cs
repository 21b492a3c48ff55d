namespace Scanner.UI.Properties
{
    /// <summary>
    /// Texts of the station.
    /// </summary>
    internal static class Resources
    {
        public static string ScanRequestOpenEditAuditoryDlg =>
            "Для сканирования аудитории нужно указать количество участников.\nОткрыть окно редактирования аудитории?";
    }
}

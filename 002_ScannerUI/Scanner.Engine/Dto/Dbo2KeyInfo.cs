namespace Scanner.Engine.Dto
{
    /// <summary>
    /// The loaded key of the DBO No.2 blanks.
    /// </summary>
    public class Dbo2KeyInfo
    {
        public string FileName { get; set; }

        public bool IsStandartWaveType { get; set; }
    }
}

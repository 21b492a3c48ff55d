namespace Scanner.Engine.Dto
{
    /// <summary>
    /// Numbers of the DBO No.2 key still free for printing.
    /// </summary>
    public class Dbo2NumbersInfo
    {
        public int AvalibleStandart { get; set; }

        public int AvalibleChine { get; set; }
    }
}

namespace Scanner.Engine.Dto
{
    /// <summary>
    /// The image of a scan and its rotation in degrees.
    /// </summary>
    public class ScanImage
    {
        public byte[] Data { get; set; }

        public int CurrentRotation { get; set; }
    }
}

using Kim.Crypto.Interfaces;

namespace Scanner.Engine.Dto
{
    /// <summary>
    /// The OGE token loaded for the station, kept with the file it came from.
    /// </summary>
    public class Token : ICspProvider
    {
        public string RegNumber { get; set; }

        public int RegionCode { get; set; }

        public int StationCode { get; set; }

        public byte[] Pfx { get; set; }

        public byte[] TokenBinary { get; set; }

        public string FileName { get; set; }
    }
}

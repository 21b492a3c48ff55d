using System;

namespace Scanner.Engine.Dto
{
    /// <summary>
    /// The certificate package of the station loaded from a file.
    /// </summary>
    public class CertPackage
    {
        public string FileName { get; set; }

        public DateTime ValidTo { get; set; }

        public byte[] Data { get; set; }
    }
}

// Stand-in for the maker's Data.Transfer library: the package (*.bnk) of an exam's scanned blanks.
// A package file holds a metadata header (XML) followed by the image of each scanned document, so
// ReadDataPackageMetadata reads the header alone.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml.Serialization;
using Data.Transfer.Core.Blobs.Statictic.V1;
using Kim.Common.Infrastructure.Enums;

namespace Data.Transfer.Core.Blobs.Statictic.V1
{
    /// <summary>The participant statistics of one auditory.</summary>
    public class AuditoryStatistic
    {
        public int Absence { get; set; }
        public int Aborted { get; set; }
        public int Deleted { get; set; }
    }
}

namespace Data.Transfer.Enities
{
    public enum TypeFile
    {
        Archive,
    }

    public class ScanDocument
    {
        public BlankBarcodeType DocType { get; set; }

        [XmlIgnore]
        public byte[] Image { get; set; }
    }

    public class AuditoryPackage : AuditoryStatistic
    {
        public int AuditoryCode { get; set; }
        public List<ScanDocument> ScanDocuments { get; set; } = new List<ScanDocument>();
    }

    public class DataPackage
    {
        public int RegionCode { get; set; }
        public int StationCode { get; set; }
        /// <summary>The exam date as dd.MM.yyyy.</summary>
        public string ExamDate { get; set; }
        public int SubjectCode { get; set; }
        public TypeFile File { get; set; }
        public List<AuditoryPackage> Auditorium { get; set; } = new List<AuditoryPackage>();
    }

    public interface IDataPackageSerialiser
    {
        void Write(DataPackage package, Stream stream);
        DataPackage ReadDataPackageMetadata(Stream stream);
    }

    public class DataPackageSerialiser : IDataPackageSerialiser
    {
        private static readonly byte[] Signature = Encoding.ASCII.GetBytes("BNK1");
        private static readonly XmlSerializer Serializer = new XmlSerializer(typeof(DataPackage));

        public void Write(DataPackage package, Stream stream)
        {
            var header = new MemoryStream();
            Serializer.Serialize(header, package);
            var writer = new BinaryWriter(stream);
            writer.Write(Signature);
            writer.Write((int)header.Length);
            writer.Write(header.ToArray());
            foreach (var document in package.Auditorium.SelectMany(a => a.ScanDocuments))
            {
                var image = document.Image ?? new byte[0];
                writer.Write(image.Length);
                writer.Write(image);
            }
            writer.Flush();
        }

        /// <summary>Reads the header of a package; throws InvalidDataException when the stream holds none.</summary>
        public DataPackage ReadDataPackageMetadata(Stream stream)
        {
            var reader = new BinaryReader(stream);
            if (!reader.ReadBytes(Signature.Length).SequenceEqual(Signature))
                throw new InvalidDataException("The file is not a data package.");
            var length = reader.ReadInt32();
            return (DataPackage)Serializer.Deserialize(new MemoryStream(reader.ReadBytes(length)));
        }
    }
}

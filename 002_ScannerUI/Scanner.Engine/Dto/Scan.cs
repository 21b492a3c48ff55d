using System;
using Kim.Common.Infrastructure.Enums;

namespace Scanner.Engine.Dto
{
    /// <summary>
    /// One scanned page of a room.
    /// </summary>
    public class Scan
    {
        public Guid Id { get; set; }

        public Guid AuditoryId { get; set; }

        public int BlankNumber { get; set; }

        public BlankBarcodeType BlankType { get; set; }

        public FormStationCodes BlankSubType { get; set; }

        public int SubjectCode { get; set; }

        public BadFormatType BadFormat { get; set; }

        public string Attention { get; set; }

        public string Comment { get; set; }

        /// <summary>
        /// The barcode read from the blank; the blanks of one participant's set share it.
        /// </summary>
        public string Barcode { get; set; }

        /// <summary>
        /// The room code read from the page, 0 when none was read.
        /// </summary>
        public int AuditoryCode { get; set; }

        public ScanImage Image { get; set; }
    }
}

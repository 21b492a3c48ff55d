/*
 * The technical preparation check list of one exam, with one nullable flag per step and the chosen
 * scanner's name; ExamService drops it when the exam is deleted.
 */
namespace Scanner.Engine.Dto
{
    /// <summary>
    /// The technical preparation check list of an exam.
    /// </summary>
    public class ExamCheckList
    {
        /// <summary>
        /// Null is a third state besides true and false.
        /// </summary>
        public bool? SystemDateTimeChecked { get; set; }

        public string ScannerName { get; set; }

        public bool? ScannerSelected { get; set; }

        public bool? ScannerCalibrationCompleted { get; set; }

        public bool? TestScanCompleted { get; set; }

        public bool? CertificatePackageLoaded { get; set; }

        public bool? TokenChecked { get; set; }

        public bool? ProtocolSaved { get; set; }
    }
}

using System;

namespace Scanner.Engine.Dto
{
    /// <summary>
    /// Raised when the scanning of one room ends, with its error or cancellation.
    /// </summary>
    public class ScanCompletedEventArgs : EventArgs
    {
        public Guid AuditoryId { get; set; }

        public Exception Error { get; set; }

        public bool HasError => Error != null;

        public bool IsCanceled { get; set; }
    }
}

using System;

namespace Scanner.Engine.Exceptions
{
    /// <summary>
    /// The calibration sheet was scanned incompletely.
    /// </summary>
    public class CalibrationSheetNotCompletedException : Exception
    {
        public CalibrationSheetNotCompletedException(string message) : base(message)
        {
        }
    }
}

using System;

namespace Scanner.Engine.Exceptions
{
    /// <summary>
    /// The scanned sheet is not the calibration sheet that was expected.
    /// </summary>
    public class WrongCalibrationSheetException : Exception
    {
        public WrongCalibrationSheetException(string message) : base(message)
        {
        }
    }
}

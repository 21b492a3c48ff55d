using System;

namespace Scanner.Engine.Interfaces
{
    public interface IPrintService
    {
        string[] GetPrinterList();

        /// <summary>
        /// done is called with a bool when printing ends.
        /// </summary>
        void PrintPdf(string printer, byte[] pdf, string documentName, Action<bool> done);
    }
}

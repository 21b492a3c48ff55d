using System;
using Printing;
using Scanner.Engine.Interfaces;

namespace Scanner.Engine.Services
{
    /// <summary>
    /// Prints PDF documents through the spooler and calls back with whether it succeeded.
    /// </summary>
    public class PrintService : IPrintService
    {
        private readonly Spooler _spooler = new Spooler();

        public string[] GetPrinterList() => _spooler.Printers;

        public void PrintPdf(string printer, byte[] pdf, string documentName, Action<bool> done)
        {
            bool printed;
            try
            {
                _spooler.Print(printer, pdf, documentName);
                printed = true;
            }
            catch (Exception)
            {
                printed = false;
            }
            done(printed);
        }
    }
}

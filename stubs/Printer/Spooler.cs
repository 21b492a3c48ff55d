// Stand-in for the printer and its spooler: the one printer is the one that the appSettings key
// "Printer" names, and "printing" writes the document's PDF bytes into the folder that the key
// "PrinterFolder" names.
using System;
using System.Configuration;
using System.IO;

namespace Printing
{
    public class Spooler
    {
        public string[] Printers
        {
            get
            {
                var printer = ConfigurationManager.AppSettings["Printer"];
                return string.IsNullOrEmpty(printer) ? new string[0] : new[] { printer };
            }
        }

        /// <summary>Spools the PDF to the printer; returns the spooled file.</summary>
        public string Print(string printer, byte[] pdf, string documentName)
        {
            if (Array.IndexOf(Printers, printer) < 0)
                throw new InvalidOperationException($"Принтер {printer} не найден.");
            var folder = ConfigurationManager.AppSettings["PrinterFolder"];
            Directory.CreateDirectory(folder);
            var file = Path.Combine(folder, $"{DateTime.Now:yyyyMMdd_HHmmss_fff}_{documentName}.pdf");
            File.WriteAllBytes(file, pdf);
            return file;
        }
    }
}

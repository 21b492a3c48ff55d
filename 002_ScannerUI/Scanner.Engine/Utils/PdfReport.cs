/*
 * Draws text lines and barcodes into a PdfSharp document. _graphics and _y act as the cursor on
 * the current page: every write first checks whether it fits above the bottom margin and opens a
 * page if not. ToArray disposes the current graphics, so saving is the last step of a report.
 */
using System;
using System.Configuration;
using System.IO;
using System.Linq;
using PdfSharp;
using PdfSharp.Drawing;
using PdfSharp.Drawing.BarCodes;
using PdfSharp.Fonts;
using PdfSharp.Pdf;

namespace Scanner.Engine.Utils
{
    /// <summary>
    /// A PDF of text lines on A4 pages, a new page when one is full.
    /// </summary>
    public class PdfReport
    {
        /// <summary>
        /// Points kept free on every side of the page.
        /// </summary>
        private const double Margin = 50;

        private readonly PdfDocument _document = new PdfDocument();
        private readonly XFont _font;
        private readonly XFont _titleFont;
        /// <summary>
        /// Graphics of the newest page only; earlier pages are finished once a new page is added.
        /// </summary>
        private XGraphics _graphics;
        /// <summary>
        /// Distance of the next line from the top of the current page.
        /// </summary>
        private double _y;

        static PdfReport()
        {
            // Installed once per process, and only when no other resolver is set.
            if (GlobalFontSettings.FontResolver == null)
                GlobalFontSettings.FontResolver = new FontFileResolver();
        }

        public PdfReport(string title)
        {
            _document.Info.Title = title;
            // Every family name goes to FontFileResolver, which maps any name to the same face.
            _font = new XFont("Report", 11);
            _titleFont = new XFont("Report", 15);
            // The first page is opened here, so _graphics is never null for Line or BarCode.
            NewPage(title);
        }

        /// <summary>
        /// Starts a page with its title.
        /// </summary>
        public PdfReport NewPage(string title)
        {
            NewPage();
            return Line(title, _titleFont).Line("");
        }

        private void NewPage()
        {
            // The previous page's graphics are disposed before the next page is added.
            _graphics?.Dispose();
            var page = _document.AddPage();
            page.Size = PageSize.A4;
            _graphics = XGraphics.FromPdfPage(page);
            _y = Margin;
        }

        public PdfReport Line(string text) => Line(text, _font);

        /// <summary>
        /// A Code 39 barcode of the number with the number below it.
        /// </summary>
        public PdfReport BarCode(string number)
        {
            var size = new XSize(260, 50);
            // Space for the barcode plus 20 points for the number below it. A barcode that does
            // not fit goes to a new page without a title.
            if (_y + size.Height + 20 > _graphics.PageSize.Height - Margin)
                NewPage();
            var code = new Code3of9Standard(number, size) { TextLocation = TextLocation.Below };
            _graphics.DrawBarCode(code, XBrushes.Black, _font, new XPoint(Margin, _y));
            // The cursor moves 30 points past the barcode, 10 more than the fit check asks for.
            _y += size.Height + 30;
            return this;
        }

        public byte[] ToArray()
        {
            // After this, drawing would use disposed graphics, so ToArray and Save end the report.
            _graphics.Dispose();
            using (var stream = new MemoryStream())
            {
                _document.Save(stream, false);
                return stream.ToArray();
            }
        }

        public string Save(string fileName)
        {
            File.WriteAllBytes(fileName, ToArray());
            return fileName;
        }

        /// <summary>
        /// Writes the text, wrapped at spaces to the page's width.
        /// </summary>
        private PdfReport Line(string text, XFont font)
        {
            // Words are added while the line fits this width.
            var width = _graphics.PageSize.Width - 2 * Margin;
            var line = "";
            foreach (var word in text.Split(' '))
            {
                var longer = line.Length == 0 ? word : line + " " + word;
                // A single word wider than the page is still written whole on its own line. Empty
                // text writes one empty line, which is how Line("") leaves a gap.
                if (line.Length > 0 && _graphics.MeasureString(longer, font).Width > width)
                {
                    Write(line, font);
                    line = word;
                }
                else
                    line = longer;
            }
            Write(line, font);
            return this;
        }

        private void Write(string text, XFont font)
        {
            // Each line takes 1.2 times the font's height.
            var height = font.GetHeight() * 1.2;
            if (_y + height > _graphics.PageSize.Height - Margin)
                NewPage();
            _graphics.DrawString(text, font, XBrushes.Black, new XRect(Margin, _y, _graphics.PageSize.Width - 2 * Margin, height), XStringFormats.TopLeft);
            _y += height;
        }

        /// <summary>
        /// The font of the reports: the file that the setting "PdfFont" names, else Arial of
        /// Windows or DejaVu Sans of Linux, which both hold Cyrillic.
        /// </summary>
        private class FontFileResolver : IFontResolver
        {
            /// <summary>
            /// Tried in this order; a missing setting is null and is skipped.
            /// </summary>
            private static readonly string[] Candidates =
            {
                ConfigurationManager.AppSettings["PdfFont"],
                Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Fonts), "arial.ttf"),
                "/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf"
            };

            /// <summary>
            /// Bold and italic are ignored, so every request resolves to the one "Report" face.
            /// </summary>
            public FontResolverInfo ResolveTypeface(string familyName, bool bold, bool italic) => new FontResolverInfo("Report");

            public byte[] GetFont(string faceName)
            {
                // The first existing file wins. If none exists, FileNotFoundException is thrown
                // when the font is first needed.
                var file = Candidates.FirstOrDefault(f => !string.IsNullOrEmpty(f) && File.Exists(f))
                           ?? throw new FileNotFoundException("Не найден шрифт для PDF (настройка PdfFont).");
                return File.ReadAllBytes(file);
            }
        }
    }
}

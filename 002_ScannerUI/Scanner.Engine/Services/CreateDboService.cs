/*
 * Builds PDF pages of the additional answer blank No.2 through PdfReport, each page headed by the
 * blank kind and the station's region and PPE codes. SetStationInfo must be called first, since
 * every page reads _station.
 */
using System.Threading.Tasks;
using Kim.Common.Infrastructure.Enums.Common;
using Kim.Extension;
using Scanner.Engine.Dto;
using Scanner.Engine.Interfaces;
using Scanner.Engine.Utils;

namespace Scanner.Engine.Services
{
    /// <summary>
    /// The DBO No.2 blanks: one page per number, with the station and the number's barcode.
    /// </summary>
    public class CreateDboService : ICreateDboService
    {
        private const string Title = "Дополнительный бланк ответов № 2";

        private Station _station;

        public void SetStationInfo(Station station) => _station = station;

        /// <summary>
        /// The test barcode joins TEST with the two-digit region and four-digit PPE, e.g. region 7
        /// and PPE 12 give TEST070012.
        /// </summary>
        public byte[] CreateTestDbo2(BlankKind blankKind) =>
            Page(new PdfReport(Title), blankKind).Line("ТЕСТОВАЯ ПЕЧАТЬ").BarCode($"TEST{_station.Region:00}{_station.Ppe:0000}").ToArray();

        public Task<byte[]> CreateDbo2(BlankKind blankKind, bool notStandardWave, string[] numbers)
        {
            var report = new PdfReport(Title);
            for (var i = 0; i < numbers.Length; i++)
            {
                // The first number uses the page the constructor opened; each later number starts
                // a new one, so n numbers give n pages and an empty array gives a report without
                // any barcode.
                if (i > 0)
                    report.NewPage(Title);
                Page(report, blankKind).Line(notStandardWave ? "Нестандартная волна" : "").BarCode(numbers[i]);
            }
            return Task.FromResult(report.ToArray());
        }

        private PdfReport Page(PdfReport report, BlankKind blankKind) =>
            report.Line(blankKind.GetDescription()).Line($"Регион: {_station.Region:00}, ППЭ: {_station.Ppe:0000}").Line("");
    }
}

/*
 * Tests for printing blank forms to PDF and for packing logs for the exam server. Printing goes
 * through the printer list of PrintService and reports success to a callback. The printed file is
 * expected in a "printer" folder named after the document. LogService.Send zips the Logs folder of
 * the store and returns the path of the stored archive.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Threading.Tasks;
using Kim.Common.Infrastructure.Enums.Common;
using Scanner.Engine.Dto;
using Scanner.Engine.Services;
using UglyToad.PdfPig;
using Xunit;

namespace Scanner.Tests.Engine
{
	public class PrintAndUploadTests : EngineTest
	{
		private readonly Station _station = new Station { Region = 77, Ppe = 1234 };

		[Fact]
		public async Task PrintedBlanksCarryOneNumberAPageAndAnUnknownPrinterFails()
		{
			var blanks = new CreateDboService();
			blanks.SetStationInfo(_station);
			// Each number passed is expected on its own page of the PDF, in order: "2000001" on
			// page 1 and "2000002" on page 2.
			var pdf = await blanks.CreateDbo2(BlankKind.Default, false, new[] { "2000001", "2000002" });
			var printer = new PrintService();
			var document = Guid.NewGuid().ToString();
			bool? printed = null;

			// The test assumes exactly one printer in the list. The callback's flag is read
			// straight after the call, so the print result must be reported before PrintPdf
			// returns.
			printer.PrintPdf(printer.GetPrinterList().Single(), pdf, document, ok => printed = ok);

			Assert.True(printed);
			using (var file = PdfDocument.Open(Directory.GetFiles("printer", $"*{document}.pdf").Single()))
				Assert.Equal(new[] { true, true }, new[] { "2000001", "2000002" }.Select((n, i) => file.GetPage(i + 1).Text.Contains(n)));
			// A printer name that is not in the list makes the callback report false instead of
			// throwing.
			printer.PrintPdf("Другой принтер", pdf, document, ok => printed = ok);
			Assert.False(printed);
		}

		[Fact]
		public void TheLogsReachTheExamServerAsOneZip()
		{
			Directory.CreateDirectory(Path.Combine(Store.Folder, "Logs"));
			File.WriteAllText(Path.Combine(Store.Folder, "Logs", "scan.log"), "scanned");

			var stored = new LogService(Store).Send(_station);

			// The archive lies in a folder named by region and PPE joined as digits: 77 and 1234
			// give "771234".
			Assert.Equal("771234", Path.GetFileName(Path.GetDirectoryName(stored)));
			using (var zip = new ZipArchive(File.OpenRead(stored)))
				Assert.Equal("scan.log", zip.Entries.Single().Name);
		}
	}
}

using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Kim.Common.Infrastructure.Enums;
using Scanner.Engine.Dto;
using Scanner.Engine.Services;
using UglyToad.PdfPig;
using Xunit;

namespace Scanner.Tests.Engine
{
	public class ReportServiceTests : EngineTest
	{
		[Fact]
		public async Task TheEndExamProtocolHoldsTheExamAndItsRooms()
		{
			var room = new Auditory { Id = Guid.NewGuid(), ExamId = Exam.Id, Code = 12, ParticipantCount = 15 };
			Store.Change(s => { s.Auditories.Add(room); return s; });
			AddScan(room);
			var drive = Directory.CreateDirectory(Path.Combine(Store.Folder, "drive")).FullName;

			var file = await new ReportService(Store, new LogService(Store)).BuildEndExamReport(new Station { Region = 77, Ppe = 1234 }, Exam, EndExamReason.NotHeld, drive);

			string text;
			using (var pdf = PdfDocument.Open(file))
				text = string.Join("\n", pdf.GetPages().Select(p => p.Text));
			foreach (var expected in new[] { "ППЭ: 1234", "27.05.2027 01 - Русский язык", "Экзамен не проводился", "Аудитория 0012: участников 15, изображений 1" })
				Assert.Contains(expected, text);
			Assert.True(File.Exists(Path.Combine(drive, "Журнал_77_1234_20270527_01.zip")));
		}
	}
}

/*
 * Tests for the PDF reports of ReportService, read back as text with PdfPig. Each test stores the
 * data a report needs, builds the report into a temporary drive folder, and looks for expected
 * lines in the extracted text. The end-of-exam report also leaves a journal archive beside it. The
 * blank-form act depends on the number states kept by Dbo2KeyService.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Kim.Common.Infrastructure.Enums;
using Kim.Common.Infrastructure.Enums.Common;
using Newtonsoft.Json;
using Scanner.Engine.Dto;
using Scanner.Engine.Services;
using UglyToad.PdfPig;
using Xunit;

namespace Scanner.Tests.Engine
{
	public class ReportServiceTests : EngineTest
	{
		private readonly Station _station = new Station { Region = 77, Ppe = 1234 };

		private readonly ReportService _reports;

		private readonly string _drive;

		public ReportServiceTests()
		{
			// ReportService gets its own LogService on the same store. It needs one to build
			// reports.
			_reports = new ReportService(Store, new LogService(Store));
			// Output folder standing in for the removable drive where reports and archives are
			// written.
			_drive = Directory.CreateDirectory(Path.Combine(Store.Folder, "drive")).FullName;
		}

		/// <summary>
		/// Joins the text of all pages with newlines, so one Contains check can match text anywhere
		/// in the document.
		/// </summary>
		private static string Text(string file)
		{
			using (var pdf = PdfDocument.Open(file))
				return string.Join("\n", pdf.GetPages().Select(p => p.Text));
		}

		[Fact]
		public async Task TheEndExamProtocolHoldsTheExamAndItsRooms()
		{
			// Room 12 with 15 participants and one scan is expected to appear as "Аудитория 0012":
			// the code is padded to four digits and followed by its participant and image counts.
			var room = new Auditory { Id = Guid.NewGuid(), ExamId = Exam.Id, Code = 12, ParticipantCount = 15 };
			Store.Change(s => { s.Auditories.Add(room); return s; });
			AddScan(room);

			var text = Text(await _reports.BuildEndExamReport(_station, Exam, EndExamReason.NotHeld, _drive));

			foreach (var expected in new[] { "ППЭ: 1234", "27.05.2027 01 - Русский язык", "Экзамен не проводился", "Аудитория 0012: участников 15, изображений 1" })
				Assert.Contains(expected, text);
			// The journal archive is named from region, PPE, the exam date as digits and the
			// two-digit subject code.
			Assert.True(File.Exists(Path.Combine(_drive, "Журнал_77_1234_20270527_01.zip")));
		}

		[Fact]
		public async Task TheTechnicalProtocolHoldsTheCheckList()
		{
			// Stores the scanner chosen for the exam. Calibration was never recorded, so the act
			// prints "нет" for it.
			await new CheckRequirementsService(Store).SetScanner(Exam, "Сканер 1");

			var text = Text(await _reports.BuildActReport(_station, Exam, _drive));

			Assert.Contains("Сканер: Сканер 1", text);
			Assert.Contains("Калибровка сканера выполнена: нет", text);
		}

		[Fact]
		public async Task TheNotificationReportListsEachRoomsRemarks()
		{
			var file = Path.Combine(_drive, "notifications.pdf");
			var notifications = new Dictionary<Auditory, IEnumerable<NotificationItem>>
			{
				[new Auditory { Code = 5 }] = new[] { new NotificationItem { State = NotificationState.Error, Message = "Нет бланка регистрации" } }
			};

			await _reports.BuildExportNotificationReport(notifications, file, Exam.Subject);

			// The room label and the state label run together in the extracted text with no space
			// between them.
			Assert.Contains("Аудитория 0005Ошибка: Нет бланка регистрации", Text(file));
		}

		[Fact]
		public async Task TheDbo2ActGivesEachRunsNumbersByOutcome()
		{
			// The station is stored first, since the key file below is for region 77 and PPE 1234.
			Store.Change(s => s.Station = _station);
			var keys = new Dbo2KeyService(Store);
			var key = Path.Combine(Store.Folder, "dbo2.dat");
			File.WriteAllText(key, JsonConvert.SerializeObject(new { RegionCode = 77, StationCode = 1234, Numbers = new[] { "2000001", "2000002" } }));
			keys.LoadKey(key);
			// Both numbers are marked printed, then 2000002 is rejected. The act is expected to
			// count 2 copies and list 2000001 as having no mark.
			await keys.SetNumbersPrinted(await keys.GetNumbersForPrint(BlankKind.Default, 2));
			await keys.SetNumbersStatusReject(new[] { "2000002" });

			var text = Text(await _reports.GenerateDbo2Act(_station, _drive));

			Assert.Contains("2 экз.", text);
			Assert.Contains("Забраковано: 2000002", text);
			Assert.Contains("Без отметки: 2000001", text);
		}
	}
}

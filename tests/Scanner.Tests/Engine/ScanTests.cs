/*
 * Scanning tests that use a folder as the scanner. Pages are small bitmap files whose names carry
 * the keys a page is recognized by. ScanManager takes them from the feeder into the room and moves
 * the files to a Scanned subfolder. ScanService and ExamService then hold the scans and the room
 * statistic that sorting, comments, type changes and deletions update. StatisticService and
 * NotificationService judge the statistic.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Kim.Common.Infrastructure.Enums;
using Scanner.Engine.Core;
using Scanner.Engine.Dto;
using Scanner.Engine.Extensions;
using Scanner.Engine.Services;
using Scheduler.Core.Enums;
using Xunit;

namespace Scanner.Tests.Engine
{
	public class ScanTests : EngineTest
	{
		/// <summary>
		/// Runs the scans and raises OnScanProcessCompleted when one finishes. Scan waits on that
		/// event.
		/// </summary>
		private readonly ScanManager _manager;
		private readonly ScanService _scans;
		private readonly StatisticService _statistic = new StatisticService();
		private readonly Scanner.Engine.ExamService.ExamService _exams;
		private readonly string _feeder;
		/// <summary>
		/// Reloaded after every change, because the statistic is only current in the copy read back
		/// from the store.
		/// </summary>
		private Auditory _room;

		public ScanTests()
		{
			_manager = new ScanManager(Store);
			_scans = new ScanService(Store);
			_exams = new Scanner.Engine.ExamService.ExamService(Store);
			_feeder = Directory.CreateDirectory(Path.Combine(Store.Folder, "feeder")).FullName;
			// The constructor cannot await, so it blocks on the task to create room 101 with 2
			// participants before any test runs.
			_room = _exams.AddOrUpdateAuditory(new Auditory { ExamId = Exam.Id, Code = 101, ParticipantCount = 2 }).Result;
		}

		/// <summary>Lays a small bitmap a page into the feeder, named by its recognized keys, and scans them into the room.</summary>
		private async Task<List<Scan>> Scan(params string[] pages)
		{
			// The three-digit index prefix keeps pages in the order given. The index is also the
			// pixel value, so each page's image bytes differ. For example, page 3 equals
			// Bitmap(3).
			for (var i = 0; i < pages.Length; i++)
				File.WriteAllBytes(Path.Combine(_feeder, $"{i:000}_{pages[i]}.bmp"), Bitmap(i));
			// The feeder folder is set as the exam's scanner before it is read back.
			_scans.ChangeScanner(Exam.Id, _feeder);
			var scanner = _scans.GetScanner(Exam.Id);
			var done = new TaskCompletionSource<ScanCompletedEventArgs>();
			// A handler is added on each call. Checking that the sender is this test instance
			// keeps it to this class's scans, and TrySetResult stops a second completion from
			// throwing.
			_manager.OnScanProcessCompleted += (sender, e) => { if (sender == this) done.TrySetResult(e); };
			// Must be called before StartScan. When the feeder has been emptied by a scan, it
			// throws InvalidOperationException, as the first test checks.
			_manager.CheckReadyForScan(scanner, null);
			_manager.StartScan(this, Exam, _room, scanner, _manager.GetScannerProfileName(scanner, Exam, _room));
			Assert.Null((await done.Task).Error);
			_room = await _exams.GetAuditoryAsync(Exam.Id, _room.Id);
			return (await _scans.GetAuditoryScansAsync(_room.Id)).ToList();
		}

		/// <summary>
		/// Builds a valid 1×1, 24-bit BMP of 58 bytes: a 54-byte header and one pixel row padded to
		/// 4 bytes. The header fields give the file size, the pixel offset 54, the info header size
		/// 40, width 1, height 1, one plane, 24 bits and an image size of 4. The value lands in the
		/// pixel's first, blue, byte.
		/// </summary>
		private static byte[] Bitmap(int colour)
		{
			var bytes = new byte[58];
			bytes[0] = (byte)'B';
			bytes[1] = (byte)'M';
			foreach (var (offset, value) in new[] { (2, 58), (10, 54), (14, 40), (18, 1), (22, 1), (26, 1), (28, 24), (34, 4) })
				BitConverter.GetBytes(value).CopyTo(bytes, offset);
			bytes[54] = (byte)colour;
			return bytes;
		}

		/// <summary>
		/// Norm becomes an empty string so that expected fault lists read as plain arrays.
		/// </summary>
		private string[] Errors(IEnumerable<Scan> scans) => scans.Select(s => s.BadFormat == BadFormatType.Norm ? "" : s.BadFormat.ToString()).ToArray();

		[Fact]
		public async Task AScannedFolderGivesTheRoomsStatisticAndNotificationsForAnIncompleteSet()
		{
			// A text file with the same prefix as the "smudge" page goes with it. That is why 6
			// files, 5 bitmaps plus this one, end up in Scanned.
			File.WriteAllText(Path.Combine(_feeder, "004_smudge.txt"), "barcode=1002");
			var scans = await Scan("type=Registration_barcode=1001_subject=1", "type=AnswerBlank1_barcode=1001_subject=1", "type=Registration_barcode=1002_subject=1", "type=MarkersForm", "smudge");

			Assert.Empty(Directory.GetFiles(_feeder));
			Assert.Equal(6, Directory.GetFiles(Path.Combine(_feeder, "Scanned")).Length);
			Assert.Throws<InvalidOperationException>(() => _manager.CheckReadyForScan(_feeder, null));
			Assert.Equal(Bitmap(3), scans[3].Image.Data);
			// The markers form goes to the staff room 7777 but keeps 101 as its room code. After
			// that, room 101 holds 4 scans: 2 works (1001 and 1002), 1 incomplete set (1002 has no
			// answer blank), 1 error (the smudge) and no forms.
			Assert.True(await _scans.MoveFormsToStaffAsync(null, Exam, _room));
			_room = await _manager.Sort(null, Exam, _room, false);
			var staff = await _exams.GetAuditoryAsync(Exam.Id, 7777);
			Assert.Equal(new[] { 4, 2, 1, 1, 0 }, new[] { _room.Statistic.All, _room.Statistic.Works, _room.Statistic.Incomplete, _room.Statistic.Errors, _room.Statistic.Forms });
			Assert.Equal(101, (await _scans.GetAuditoryScansAsync(staff.Id)).Single().AuditoryCode);
			Assert.False(_statistic.IsFullSet(_room));
			var notifications = new NotificationService(_statistic).GetNotifications(_room, Exam.Subject).ToList();
			// The staff room holding only the moved form gives no notifications, while room 101
			// gives two errors. One of them reports the single incomplete set.
			Assert.Equal(2, notifications.Count(n => n.State == NotificationState.Error));
			Assert.Contains(notifications, n => n.Message.StartsWith("Неполных комплектов бланков 1"));
			Assert.Empty(new NotificationService(_statistic).GetNotifications(staff, Exam.Subject));
		}

		[Fact]
		public async Task AFilterShowsTheScansCountedInItsStatisticGroup()
		{
			var scans = await Scan("type=Registration_barcode=1001_subject=1", "type=AnswerBlank1_barcode=1001_subject=1", "type=Registration_barcode=1002_subject=1", "type=MarkersForm", "type=Registration_barcode=1003_subject=2");
			// A scan without a barcode is shown by its blank type, so the markers form appears as
			// "MarkersForm".
			string Group(Statistic filter) => string.Join(" ", _statistic.Calculate(scans, filter, Exam.Subject, false).Select(s => s.Barcode ?? s.BlankType.ToString()));

			Assert.Equal("1001 1001 1002 MarkersForm 1003", Group(Statistic.Total));
			Assert.Equal("MarkersForm", Group(Statistic.Forms));
			Assert.Equal("1001 1001 1002 1003", Group(Statistic.Works));
			// 1002 and 1003 have only a registration blank and count as incomplete. 1003 belongs
			// to subject 2, which also makes it an error.
			Assert.Equal("1002 1003", Group(Statistic.Incomplete));
			Assert.Equal("1003", Group(Statistic.Errors));
			// A comment moves 1003 out of Errors and into Commented, once the scans are read
			// again.
			await _scans.SetCommentAsync(null, _room, Exam.Subject, new List<Guid> { scans[4].Id }, "Участник ошибся предметом");
			scans = (await _scans.GetAuditoryScansAsync(_room.Id)).ToList();
			Assert.Equal("", Group(Statistic.Errors));
			Assert.Equal("1003", Group(Statistic.Commented));
		}

		[Fact]
		public async Task LinkingPutsEachSetTogetherAndAMovedBlankBreaksItsLink()
		{
			// This changes the shared subject of the exam, so the blanks of a set must follow one
			// another.
			Exam.Subject.BlankSetType = BlankSetType.Linked;
			var scans = await Scan("type=Registration_barcode=1001_subject=1", "type=Registration_barcode=1002_subject=1", "type=AnswerBlank1_barcode=1001_subject=1", "type=AnswerBlank1_barcode=1002_subject=1");
			// Both answer blanks come after another registration blank and are flagged WrongOrder.
			// The set is still full, so Sort is allowed to regroup it.
			Assert.Equal(new[] { "", "", "WrongOrder", "WrongOrder" }, Errors(scans));
			Assert.True(_statistic.IsFullSet(_room));

			// Sorting groups each registration blank with its answer blank and clears the order
			// errors.
			_room = await _manager.Sort(null, Exam, _room, _statistic.IsFullSet(_room));
			scans = (await _scans.GetAuditoryScansAsync(_room.Id)).ToList();
			Assert.Equal(new[] { "1001", "1001", "1002", "1002" }, scans.Select(s => s.Barcode));
			Assert.Equal(0, _room.Statistic.Errors);

			// Moves the last scan, the 1002 answer blank, to the front. After the insert, its old
			// copy sits at index 4. ChangeSequence renumbers the list and CheckLinks flags only
			// the blank now out of place.
			scans.Insert(0, scans[3]);
			scans.RemoveAt(4);
			scans = _scans.CheckLinks(scans.ChangeSequence(), Exam.Subject);
			await _scans.UpdateScansAsync(null, Exam, _room, scans);
			Assert.Equal(new[] { "WrongOrder", "", "", "" }, Errors(await _scans.GetAuditoryScansAsync(_room.Id)));
			// The scan name is the blank number padded to four digits, followed by the blank
			// type's display name.
			Assert.Equal("0001 Бланк ответов № 1", _scans.GetScanName(scans[0], Exam.Subject));
			Assert.Equal(1, (await _exams.GetAuditoryAsync(Exam.Id, _room.Id)).Statistic.Errors);
		}

		[Fact]
		public async Task TheOperatorsCorrectionsClearTheFaultsAndIgnoredNotificationsAreWarnings()
		{
			// The text file gives barcode 1001 to page 001. The test still expects that page to
			// report NoBarcode.
			File.WriteAllText(Path.Combine(_feeder, "001_smudge.txt"), "barcode=1001");
			var scans = await Scan("type=Registration_barcode=1001_subject=1", "smudge", "type=Registration_barcode=1002_subject=2", "type=AnswerBlank1_barcode=1002_subject=1");
			Assert.Equal(new[] { "", "NoBarcode", "WrongSubject", "" }, Errors(scans));

			// Retyping the page, commenting the wrong-subject blank and ignoring notifications are
			// expected to leave no errors, one commented scan and a full set. The comment is also
			// kept as the scan's Attention text.
			_room = await _scans.ChangeBlankTypeAsync(null, _room, Exam.Subject, new List<Guid> { scans[1].Id }, BlankBarcodeType.AnswerBlank1);
			await _scans.SetCommentAsync(null, _room, Exam.Subject, new List<Guid> { scans[2].Id }, "Участник ошибся предметом");
			_room = await _exams.SetIgnoreNotificationsAsync(_room.Id);
			Assert.True(new[] { 0, 1 }.SequenceEqual(new[] { _room.Statistic.Errors, _room.Statistic.Commented }) && _statistic.IsFullSet(_room));
			Assert.Equal("Участник ошибся предметом", (await _scans.GetScanAsync(scans[2].Id)).Attention);
			Assert.DoesNotContain(new NotificationService(_statistic).GetNotifications(_room, Exam.Subject), n => n.State == NotificationState.Error);

			// A comment call without text removes the comment, and setting the exam's subject
			// clears the subject fault. Both counts drop back to 0.
			await _scans.SetCommentAsync(null, _room, Exam.Subject, new List<Guid> { scans[2].Id });
			await _scans.SetCurrentSubjectAsync(null, _room, Exam.Subject, new List<Guid> { scans[2].Id });
			_room = await _exams.GetAuditoryAsync(Exam.Id, _room.Id);
			Assert.True(_room.Statistic.Errors == 0 && _room.Statistic.Commented == 0);
		}

		[Fact]
		public async Task DeletingRenumbersTheRoomAndARotationIsKept()
		{
			var scans = await Scan("type=Registration_barcode=1001_subject=1", "type=AnswerBlank1_barcode=1001_subject=1", "type=Registration_barcode=1002_subject=1");
			// After the first scan is deleted, the two left are renumbered 1 and 2. The room
			// counts 2 scans, both works.
			_room = await _scans.DeleteAsync(null, Exam, _room, scans[0].Id);
			Assert.Equal(new[] { 1, 2 }, (await _scans.GetAuditoryScansAsync(_room.Id)).Select(s => s.BlankNumber));
			Assert.Equal(new[] { 2, 2 }, new[] { _room.Statistic.All, _room.Statistic.Works });

			// Each call starts from the rotation it is given. Left from 0 gives 270 and right from
			// 90 gives 180. The store keeps the last value, 180, and the returned bytes are still
			// those scanned.
			var left = await _scans.RotateImageLeftAsync(new ImageRotationArg { ImageId = scans[1].Id });
			var right = await _scans.RotateImageRightAsync(new ImageRotationArg { ImageId = scans[1].Id, CurrentRotation = 90 });
			Assert.Equal(new[] { 270, 180, 180 }, new[] { left.CurrentRotation, right.CurrentRotation, (await _scans.GetImageAsync(scans[1].Id)).CurrentRotation });
			Assert.Equal(Bitmap(1), right.Image);
			// Zooming in on 590×830 is expected to stop at MaxPreviewSize, and zooming out on
			// 160×220 to stop at PreviewSize.
			Assert.Equal(ScanConstants.MaxPreviewSize, _scans.ZoomIn(new System.Drawing.Size(590, 830), ScanConstants.MaxPreviewSize));
			Assert.Equal(ScanConstants.PreviewSize, _scans.ZoomOut(new System.Drawing.Size(160, 220)));
		}

		[Fact]
		public void CalibrationNeedsTheExpectedSheet()
		{
			// An empty feeder has no sheet. With both sheets present, the first call, whose last
			// argument is true, rejects one sheet, and the second call succeeds and leaves the
			// feeder empty.
			Assert.Throws<Scanner.Engine.Exceptions.CalibrationSheetNotCompletedException>(() => _manager.StartTestScan(null, Exam, _room, _feeder, null, false));
			File.WriteAllBytes(Path.Combine(_feeder, "1_type=Calibration.bmp"), Bitmap(0));
			File.WriteAllBytes(Path.Combine(_feeder, "2_type=StaffCalibration.bmp"), Bitmap(0));
			Assert.Throws<Scanner.Engine.Exceptions.WrongCalibrationSheetException>(() => _manager.StartTestScan(null, Exam, _room, _feeder, null, true));
			_manager.StartTestScan(null, Exam, _room, _feeder, null, true);
			Assert.Empty(Directory.GetFiles(_feeder));
		}

		[Fact]
		public async Task TheTestScanTreeFailsOnUnrecognizedAndMissingMandatoryBlanks()
		{
			// The test room accepts scans from several rooms. The auditory keys 5 and 6 give 2
			// rooms with one work each.
			_room = await _exams.GetOrCreateTestAuditory(Exam);
			var scans = await Scan("type=Registration_barcode=1001_subject=1_auditory=5", "type=Registration_barcode=1002_subject=1_auditory=6", "smudge");
			var tree = new TestScanService().GetStatistic(null, Exam, scans, _statistic.GetMandatoryBlankTypes(Exam.Subject));

			// The failed nodes are the critical root, recognition naming only the smudge scan, the
			// missing mandatory answer blank and the blank sets.
			var failed = tree.Roots.GetAllNodes().Where(n => n.State != Kim.ValidationMessage.Enums.CheckRuleResult.Successfull).ToList();
			Assert.Equal(new[] { "Тестовое сканирование", "Распознавание бланков", "Бланк ответов № 1", "Комплекты бланков" }, failed.Select(n => n.Name));
			Assert.Equal(new[] { scans[2].Id }, failed[1].ScanIds);
			Assert.Equal(Kim.ValidationMessage.Enums.CheckRuleResult.CriticalFailed, failed[0].State);
			Assert.Equal(new[] { 2, 2 }, new[] { tree.AuditoryCount, tree.WorksCount });
		}

		[Fact]
		public void TheSubjectsBlankSetGivesItsBlankTypesAndHelp()
		{
			// An Oms subject needs only AnswerBlank1 and maps to the GiaTestWorks form code. The
			// help text changes with the second argument: the participant's blank set for false,
			// the staff forms for true.
			var oms = new Subject { Code = 5, Name = "Тест", BlankSetType = BlankSetType.Oms };
			Assert.Equal(BlankBarcodeType.AnswerBlank1, _statistic.GetMandatoryBlankTypes(oms));
			Assert.False(_statistic.GetAllowedBlankTypes(new Subject { BlankSetType = BlankSetType.Oge }).HasFlag(BlankBarcodeType.AnswerBlankAdditional2));
			Assert.Equal(FormStationCodes.GiaTestWorks, _statistic.GetVedType(oms));
			Assert.Contains("Комплект бланков участника: Бланк ответов № 1.", new HelpService().GetHelp(oms, false));
			Assert.Contains("формы ППЭ", new HelpService().GetHelp(oms, true));
		}
	}
}

/*
 * Tests the per-exam check list kept by CheckRequirementsService. It checks that the flags reach
 * the data folder, that changing the scanner clears the calibration and test-scan flags, and that
 * resetting the test scan removes only the scans of the exam's test room.
 */
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using System.Threading.Tasks;
using Scanner.Engine.Dto;
using Scanner.Engine.Services;
using Xunit;

namespace Scanner.Tests.Engine
{
	public class CheckRequirementsServiceTests : EngineTest
	{
		private readonly CheckRequirementsService _service;

		public CheckRequirementsServiceTests() => _service = new CheckRequirementsService(Store);

		[Fact]
		public async Task TheCheckListIsKeptPerExam()
		{
			await _service.SetDateTimeChecked(Exam, true);
			await _service.SetProtocolSaved(Exam, true);

			// A second service over a new DataStore on the same folder reads the flags back, so
			// they were persisted rather than held by the first service. An exam with no list
			// gives one whose flags are null.
			var list = await new CheckRequirementsService(new Scanner.Engine.Core.Serializer.DataStore(Store.Folder)).LoadCheckList(Exam);
			Assert.True(list.SystemDateTimeChecked == true && list.ProtocolSaved == true);
			Assert.Null((await _service.LoadCheckList(new ExamView())).ProtocolSaved);
		}

		[Fact]
		public async Task ANewScannerNeedsANewCalibrationAndTestScan()
		{
			await _service.SetScanner(Exam, "A");
			await _service.SetScannerCalibrationState(Exam, true);
			await _service.SetTestScanCompleted(Exam, true);

			var same = await _service.SetScanner(Exam, "A");
			Assert.True(same.ScannerSelected == true && same.ScannerCalibrationCompleted == true && same.TestScanCompleted == true);

			// Setting the same scanner name again keeps every flag; only a different name clears
			// calibration and test scan.
			var other = await _service.SetScanner(Exam, "B");
			Assert.Equal("B", other.ScannerName);
			Assert.False(other.ScannerCalibrationCompleted == true || other.TestScanCompleted == true);

			await _service.SetScannerCalibrationState(Exam, true);
			Assert.False((await _service.ResetScannerCalibrationState(Exam)).ScannerCalibrationCompleted);
			var reset = await _service.ResetScanner(Exam);
			Assert.True(reset.ScannerName == null && reset.ScannerSelected == false);
		}

		[Fact]
		public async Task ResettingTheTestScanDiscardsTheTestRoomsScansOnly()
		{
			var exams = new Scanner.Engine.ExamService.ExamService(Store);
			var test = await exams.GetOrCreateTestAuditory(Exam);
			var staff = await exams.GetAuditoryAsync(Exam.Id, 7777);
			AddScan(test);
			AddScan(staff);
			await _service.SetTestScanCompleted(Exam, true);

			Assert.False((await _service.ResetTestScan(Exam)).TestScanCompleted);
			// The staff room (code 7777) keeps its scan while the test room's scan is gone.
			// ResetTestScanState below clears the flag but leaves the new scan in place.
			Assert.Equal(staff.Id, Store.Read(s => s.Scans.Single().AuditoryId));

			AddScan(test);
			await _service.SetTestScanCompleted(Exam, true);
			await _service.ResetTestScanState(Exam.Id);
			Assert.False((await _service.LoadCheckList(Exam)).TestScanCompleted);
			Assert.Single(Store.Read(s => s.Scans));
		}
	}
}

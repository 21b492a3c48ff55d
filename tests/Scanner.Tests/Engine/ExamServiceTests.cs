/*
 * Tests ExamService over the per-test store. It covers saving the station and token, the staff
 * room 7777 and test room 10000 created on demand, and adding, updating and deleting rooms. It
 * also covers the scan and blank checks and ending or deleting an exam.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using Kim.Common.Infrastructure.Enums;
using Scanner.Engine.Dto;
using Scanner.Engine.Utils;
using Xunit;

namespace Scanner.Tests.Engine
{
	public class ExamServiceTests : EngineTest
	{
		private readonly Scanner.Engine.ExamService.ExamService _service;

		public ExamServiceTests() => _service = new Scanner.Engine.ExamService.ExamService(Store);

		[Fact]
		public async Task StationAndTokenAreKeptInTheDataFolder()
		{
			await _service.SaveTokenAsync(new Token { RegNumber = "R1", RegionCode = 77, StationCode = 1234, Pfx = new byte[] { 1, 2 } });
			await _service.SaveStationAsync(new Station { Region = 77, Ppe = 1234, CanChangeRegion = true });

			var again = new Scanner.Engine.ExamService.ExamService(new Scanner.Engine.Core.Serializer.DataStore(Store.Folder));
			var station = await again.GetStationAsync();
			// Read back through a new DataStore on the same folder, CanChangeRegion saved as true
			// comes back false. The report name joins region 77, station 1234, the exam date
			// 20270527 and subject code 1 written as 01.
			Assert.True(station.Ppe == 1234 && !station.CanChangeRegion);
			Assert.Equal(new byte[] { 1, 2 }, (await again.GetTokenAsync()).Pfx);
			Assert.Equal("Уведомления_77_1234_20270527_01.pdf", again.GetExportNotificationReportFileName(station, Exam));
		}

		[Fact]
		public async Task StaffAndTestRoomsAreCreatedOnceAndTheTestRoomIsNotListed()
		{
			Assert.False(await _service.AuditoriesExists(Exam.Id));
			// Code 1 is not created on request, while 7777 is. The test room is found under 10000
			// but left out of the existing codes.
			Assert.Null(await _service.GetAuditoryAsync(Exam.Id, 1));
			var staff = await _service.GetAuditoryAsync(Exam.Id, 7777);
			var test = await _service.GetOrCreateTestAuditory(Exam);

			Assert.True(staff.IsStaff && staff.ReadyToScan);
			Assert.Equal(staff.Id, (await _service.GetAuditoryAsync(Exam.Id, 7777)).Id);
			Assert.Equal(test.Id, (await _service.GetAuditoryAsync(Exam.Id, 10000)).Id);
			Assert.Equal(new[] { 7777 }, await _service.GetExistingAuditoryCodesAsync(Exam.Id));
			Assert.True(await _service.AuditoriesExists(Exam.Id));
		}

		[Fact]
		public async Task RoomsAreAddedUpdatedAndKeepTheirCodesUnique()
		{
			var room = await _service.AddOrUpdateAuditory(new Auditory { ExamId = Exam.Id, Code = 12 });
			Assert.NotEqual(Guid.Empty, room.Id);
			// A new room gets an Id but is not ready to scan until ParticipantCount is set, here
			// to 15. A second room with code 12 throws.
			Assert.False(room.ReadyToScan);

			room.ParticipantCount = 15;
			await _service.AddOrUpdateAuditory(room);
			Assert.True((await _service.GetAuditoryAsync(Exam.Id, room.Id)).ReadyToScan);
			await Assert.ThrowsAsync<InvalidOperationException>(() => _service.AddOrUpdateAuditory(new Auditory { ExamId = Exam.Id, Code = 12 }));

			Assert.True((await _service.SetIgnoreNotificationsAsync(room.Id)).IgnoreNotifications);
			// Only room 12 exists here, since this test never asks for the staff room.
			Assert.Single(await _service.GetAuditoriesAsync(Exam));
		}

		[Fact]
		public async Task OnlyAnEmptyRoomOtherThanTheStaffIsDeleted()
		{
			var staff = await _service.GetAuditoryAsync(Exam.Id, 7777);
			var scanned = await _service.AddOrUpdateAuditory(new Auditory { ExamId = Exam.Id, Code = 1 });
			var empty = await _service.AddOrUpdateAuditory(new Auditory { ExamId = Exam.Id, Code = 2 });
			AddScan(scanned);

			// The staff room and a room with a scan both throw; only the empty room 2 is deleted,
			// leaving 1 and 7777.
			await Assert.ThrowsAsync<InvalidOperationException>(() => _service.DeleteAuditoryAsync(staff));
			await Assert.ThrowsAsync<InvalidOperationException>(() => _service.DeleteAuditoryAsync(scanned));
			await _service.DeleteAuditoryAsync(empty);

			Assert.Equal(new[] { 1, 7777 }, (await _service.GetAuditoriesAsync(Exam)).Select(a => a.Code).OrderBy(c => c));
		}

		[Fact]
		public async Task BlanksAreScansOfParticipantRoomsAndScansLeaveOutTheTestRoom()
		{
			AddScan(await _service.GetOrCreateTestAuditory(Exam));
			// Scans in the test room do not count. A staff-room scan counts as a scan but not as a
			// blank; only a scan in a participant room (code 3) counts as a blank.
			Assert.False(await _service.HasScansAsync(Exam.Id));

			AddScan(await _service.GetAuditoryAsync(Exam.Id, 7777));
			Assert.True(await _service.HasScansAsync(Exam.Id));
			Assert.False(await _service.HasBlanksAsync(Exam.Id));

			AddScan(await _service.AddOrUpdateAuditory(new Auditory { ExamId = Exam.Id, Code = 3 }));
			Assert.True(await _service.HasBlanksAsync(Exam.Id));
		}

		[Fact]
		public async Task EndingAnExamClosesItWithItsReason()
		{
			var ended = await _service.EndExamAsync(Exam, EndExamReason.NotHeld);

			Assert.True(ended.Closed);
			Assert.Equal(EndExamReason.NotHeld, (await _service.GetExamsAsync()).Single().EndExamReason);
			// Ending an exam that was never stored throws.
			await Assert.ThrowsAsync<InvalidOperationException>(() => _service.EndExamAsync(new ExamView { Id = Guid.NewGuid() }, EndExamReason.Success));
		}

		[Fact]
		public async Task DeletingAnExamRemovesItsRoomsScansAndCheckList()
		{
			var other = new ExamView { Id = Guid.NewGuid() };
			Store.Change(s => { s.Exams.Add(other); s.CheckLists[Exam.Id] = new ExamCheckList(); return s; });
			var room = await _service.GetAuditoryAsync(Exam.Id, 7777);
			AddScan(room);
			var kept = await _service.GetAuditoryAsync(other.Id, 7777);

			// The other exam's staff room is kept, while this exam's room, scan and check list are
			// all removed.
			await _service.DeleteExamAsync(Exam);

			Assert.Equal(other.Id, (await _service.GetExamsAsync()).Single().Id);
			Assert.True(Store.Read(s => s.Scans.Count == 0 && s.CheckLists.Count == 0 && s.Auditories.Single().Id == kept.Id));
		}

		[Fact]
		public void RoomsAreOrderedByCodeWithTheStaffLast()
		{
			var rooms = new[] { 7777, 9000, 12 }.Select(c => new Auditory { Code = c }).ToList();
			rooms.Sort(new AuditoryComparer());
			// Staff room 7777 sorts after 9000, so the order is not plain numeric.
			Assert.Equal(new[] { 12, 9000, 7777 }, rooms.Select(a => a.Code));
		}
	}
}

/*
 * Tests for loading an exam key, either from a password file or from a key file, and for loading
 * print-station journals against that key. Each test writes its inputs as temporary files in the
 * store folder through Write. Results are checked both in the returned value and in the key state
 * kept in the store for the exam.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Kim.ValidationMessage.Enums;
using Newtonsoft.Json;
using Scanner.Engine.Dto;
using Scanner.Engine.Services;
using Xunit;

namespace Scanner.Tests.Engine
{
	public class KeyAndJournalsTests : EngineTest
	{
		/// <summary>
		/// Region 77 and PPE 1234 match the station codes given to ExamFile by the accepted files.
		/// A file with any other station code is refused.
		/// </summary>
		private readonly Station _station = new Station { Region = 77, Ppe = 1234 };

		private readonly SymmetricKeyService _keys;

		public KeyAndJournalsTests() => _keys = new SymmetricKeyService(Store);

		/// <summary>
		/// A string is written exactly as given, so malformed text such as "{" reaches the loader
		/// unchanged. Any other object is serialized to JSON. Each call uses a new Guid name, so
		/// files written in one test never overwrite each other.
		/// </summary>
		private string Write(object content)
		{
			var file = Path.Combine(Store.Folder, Guid.NewGuid() + ".dat");
			File.WriteAllText(file, content as string ?? JsonConvert.SerializeObject(content));
			return file;
		}

		/// <summary>
		/// Builds the shape shared by key and journal files. Room code 3 is given Printed 0 and
		/// every other room 15. The journal test expects the P3 file, whose only room is 3, to be
		/// reported as not used.
		/// </summary>
		private object ExamFile(int station, string printStation, params int[] rooms) => new
		{
			RegionCode = 77, StationCode = station, Exam.ExamDate, SubjectCode = 1, PrintStation = printStation,
			Auditories = rooms.Select(code => new { Code = code, Printed = code == 3 ? 0 : 15 })
		};

		/// <summary>
		/// Reads the key state stored for the exam, so assertions see what the services persisted
		/// rather than what they returned.
		/// </summary>
		private KeyAndJournalsState State => Store.Read(s => s.KeyStates[Exam.Id]);

		[Fact]
		public async Task AKeyByAWrongPasswordIsRefused()
		{
			// This password does not start with the check value of the rest, so the load must
			// report Error and leave the key not loaded.
			var passwords = new[] { new KeyPasswordDto { ExamDate = Exam.ExamDate, SubjectCode = 1, Password = "ZZ01ABC" } };
			var result = (await _keys.LoadKeyByPasswordAsync(Exam, Exam.Subject.BlankSetType, Write(passwords))).Single();

			Assert.Equal(CheckRuleResult.Error, result.Result);
			Assert.False((await new Scanner.Engine.ExamService.ExamService(Store).GetKeyAndJournalsStateAsync(Exam)).KeyLoaded);

			// A valid password is the EAN check value of its remainder followed by that remainder.
			passwords[0].Password = "01ABC".Insert(0, Kim.Extension.StringExtensions.EAN("01ABC"));
			Assert.Equal(CheckRuleResult.OK, (await _keys.LoadKeyByPasswordAsync(Exam, Exam.Subject.BlankSetType, Write(passwords))).Single().Result);
			Assert.True(State.KeyLoaded);
		}

		[Fact]
		public async Task AKeyOfAnotherStationOrAnUnreadableFileIsRefused()
		{
			// Plain text is not a key file and is refused as an error. A well-formed file for
			// station 9999 is refused with a message naming the PPE.
			Assert.Equal(CheckRuleResult.Error, (await _keys.LoadKeyAsync(_station, Exam, Write("not a key"))).Single().Result);
			Assert.Contains("ППЭ", (await _keys.LoadKeyAsync(_station, Exam, Write(ExamFile(9999, null, 1)))).Single().Message);

			// Marks the token as checked before a successful load, so the assertion below can show
			// that loading a key resets that flag.
			await _keys.SetTokenCheckedAsync(Exam.Id, true);
			Assert.Equal(CheckRuleResult.OK, (await _keys.LoadKeyAsync(_station, Exam, Write(ExamFile(1234, null, 1, 2)))).Single().Result);
			Assert.True(State.KeyLoaded && !State.TokenChecked);
		}

		[Fact]
		public async Task JournalsSetTheRoomsParticipantsAndReportWhatWasNotLoaded()
		{
			// The key lists rooms 1 and 2. The journal outcomes below are judged against this
			// list.
			await _keys.LoadKeyAsync(_station, Exam, Write(ExamFile(1234, null, 1, 2)));
			// The test expects these results: P1 and P2 count as the 2 loaded files; P3 is unused
			// because its only room printed nothing; the two P4 files are duplicates; station 1 is
			// a wrong exam; "{" is a wrong format. Room 5 is outside the key, yet its participant
			// count of 15 is still stored.
			var files = new List<string>
			{
				Write(ExamFile(1234, "P1", 1)), Write(ExamFile(1234, "P2", 2, 5)),
				Write(ExamFile(1234, "P3", 3)), Write(ExamFile(1234, "P4", 1)), Write(ExamFile(1234, "P4", 2)),
				Write(ExamFile(1, "P5", 1)), Write("{")
			};

			var result = await new JournalService(Store).LoadJournalAsync(_station, Exam, files);

			Assert.Equal(CheckRuleResult.Error, result.Result);
			Assert.Equal(2, result.LoadedFiles);
			Assert.True(result.HasDuplicates && result.HasWrongExam && result.HasWrongFormat);
			Assert.Equal(new[] { Path.GetFileName(files[2]) }, result.NotUsedPrintStation);
			Assert.Equal(new[] { 5 }, result.ExceptKeyAuditories);
			Assert.Equal(2, State.JournalsLoadedCount);
			Assert.Equal(15, Store.Read(s => s.Auditories.Single(a => a.ExamId == Exam.Id && a.Code == 5).ParticipantCount));
		}
	}
}

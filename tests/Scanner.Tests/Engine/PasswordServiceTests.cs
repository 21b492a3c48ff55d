/*
 * Tests for keeping key passwords by exam date and for writing them to a password file.
 * SetPassword stores a password under the day of the given time, with a subject code taken from
 * the password. The save service's Validate compares the subjects of a date with the passwords
 * stored for it. It raises OnValidateQuestion for the subjects that have no password and lets the
 * answer decide whether saving may go on.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Scanner.Engine.Services;
using Xunit;

namespace Scanner.Tests.Engine
{
	public class PasswordServiceTests : EngineTest
	{
		/// <summary>
		/// The exam date shared by every test. The tests add hours or days to it to check that
		/// storage is keyed by day.
		/// </summary>
		private static readonly DateTime Date = new DateTime(2027, 5, 20);

		private readonly KeyPasswordService _passwords;

		private readonly SavePasswordService _save;

		public PasswordServiceTests()
		{
			_passwords = new KeyPasswordService(Store);
			_save = new SavePasswordService(Store);
		}

		[Fact]
		public async Task PasswordsAreKeptByExamDateWithTheirSubject()
		{
			// The 9-hour offset still lands on Date, while the next day's password must not show
			// up for Date. The stored subject 9 matches the digits inside "ab09xyz".
			await _passwords.SetPassword(Date.AddHours(9), "ab09xyz");
			await _passwords.SetPassword(Date.AddDays(1), "cd10xyz");

			var stored = (await _passwords.GetPasswords(Date)).Single();
			Assert.Equal(9, stored.SubjectCode);
			// The lower-case password is found when queried in upper case, so the comparison
			// ignores case. The later save test shows the passwords are written in upper case.
			Assert.True(await _passwords.HasPassword(Date, "AB09XYZ"));
			Assert.False(await _passwords.HasPassword(Date, "cd10xyz"));

			await _passwords.Delete(stored.Id);
			Assert.Empty(await _passwords.GetPasswords(Date));
		}

		[Fact]
		public async Task SubjectsOfTheDateWithoutPasswordAreAskedAbout()
		{
			IEnumerable<long> asked = null;
			var answer = false;
			// Records the subject codes asked about and answers with the current value of answer.
			// This lets the test flip the answer between calls.
			_save.OnValidateQuestion += codes => { asked = codes; return Task.FromResult(answer); };
			await _passwords.SetPassword(Date, "ab09xyz");
			await _passwords.SetPassword(Date, "ab10xyz");

			Assert.False(await _save.Validate(Date));
			// The date's other subjects, 11 and 13, have no password, so they are offered to the
			// handler. A false answer stops the save, and a true answer lets it proceed.
			Assert.Equal(new long[] { 11, 13 }, asked);
			answer = true;
			Assert.True(await _save.Validate(Date));

			await _passwords.SetPassword(Date, "ab11xyz");
			await _passwords.SetPassword(Date, "ab13xyz");
			asked = null;
			// Once every subject of the date has a password, Validate passes without raising the
			// question.
			Assert.True(await _save.Validate(Date));
			Assert.Null(asked);
		}

		[Fact]
		public async Task WithNoOneToAskMissingPasswordsStopTheSave()
		{
			// With no handler attached, subjects without a password make Validate fail. A date
			// with no subjects to check passes.
			Assert.False(await _save.Validate(Date));
			Assert.True(await _save.Validate(new DateTime(2027, 1, 1)));
		}

		[Fact]
		public async Task SavingWritesThePasswordsOfTheDate()
		{
			await _passwords.SetPassword(Date, "ab09xyz");
			await _passwords.SetPassword(Date.AddDays(1), "ab10xyz");

			await _save.Save(Date);

			// The file goes to a Keys folder and is named with the date as year, month and day
			// digits. It holds only that day's passwords.
			var file = File.ReadAllText(Path.Combine(Store.Folder, "Keys", "KeyByPassword_20270520.dat"));
			Assert.Contains("AB09XYZ", file);
			Assert.DoesNotContain("AB10XYZ", file);
		}
	}
}

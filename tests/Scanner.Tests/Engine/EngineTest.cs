/*
 * Each test class instance gets its own store folder under the temp path, so tests share no data.
 * The exam date and subject code 1 show up in the file names and package fields that other tests
 * assert.
 */
using System;
using System.IO;
using Scanner.Engine.Core.Serializer;
using Scanner.Engine.Dto;

namespace Scanner.Tests.Engine
{
	/// <summary>A data store in a new temporary folder, with one stored exam.</summary>
	public abstract class EngineTest
	{
		protected readonly DataStore Store = new DataStore(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N")));

		protected readonly ExamView Exam = new ExamView { Id = Guid.NewGuid(), ExamDate = new DateTime(2027, 5, 27), Subject = new Subject { Code = 1, Name = "Русский язык" } };

		protected EngineTest() => Store.Change(s => { s.Exams.Add(Exam); return Exam; });

		protected void AddScan(Auditory auditory) => Store.Change(s => { s.Scans.Add(new Scan { Id = Guid.NewGuid(), AuditoryId = auditory.Id }); return s; });
	}
}

using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Data.Transfer.Enities;
using Kim.Common.Infrastructure.Enums;
using Scanner.Engine.Dto;
using Scanner.Engine.Services;
using Xunit;

namespace Scanner.Tests.Engine
{
	public class ExportServiceTests : EngineTest
	{
		[Fact]
		public async Task TheExportedPackageNamesTheExamAndTheChosenRooms()
		{
			var rooms = new[] { 2, 1, 3 }.Select(code => new Auditory { Id = Guid.NewGuid(), ExamId = Exam.Id, Code = code }).ToList();
			Store.Change(s =>
			{
				s.Auditories.AddRange(rooms);
				s.Scans.Add(new Scan { AuditoryId = rooms[0].Id, BlankNumber = 2, BlankType = BlankBarcodeType.AnswerBlank1, Image = new ScanImage { Data = new byte[] { 2 } } });
				s.Scans.Add(new Scan { AuditoryId = rooms[0].Id, BlankNumber = 1, BlankType = BlankBarcodeType.Registration, Image = new ScanImage { Data = new byte[] { 1 } } });
				return s;
			});
			var serialiser = new DataPackageSerialiser();

			await new ExportService(Store, serialiser).CreateCommonFileForExport(new ExportParams
			{
				Path = Store.Folder, Station = new Station { Region = 77, Ppe = 1234 }, Exam = Exam, Auditories = rooms.Take(2).ToList()
			});

			DataPackage package;
			using (var stream = File.OpenRead(Directory.GetFiles(Store.Folder, "*.bnk").Single()))
				package = serialiser.ReadDataPackageMetadata(stream);
			Assert.Equal((77, 1234, "27.05.2027", 1, TypeFile.Archive), (package.RegionCode, package.StationCode, package.ExamDate, package.SubjectCode, package.File));
			Assert.Equal(new[] { 1, 2 }, package.Auditorium.Select(a => a.AuditoryCode));
			Assert.Equal(new[] { BlankBarcodeType.Registration, BlankBarcodeType.AnswerBlank1 }, package.Auditorium[1].ScanDocuments.Select(d => d.DocType).ToArray());
			Assert.Equal(new[] { true, true, false }, Store.Read(s => rooms.Select(r => s.Auditories.Single(a => a.Id == r.Id).ExportDateTime != null).ToArray()));
		}
	}
}

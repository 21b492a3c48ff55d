/*
 * Tests ExportService in three cases. It exports chosen rooms of an exam into one .bnk package,
 * read back with DataPackageSerialiser. It refuses a certificate package whose key it does not
 * accept, and it saves test scans as a multi-page TIFF. The stored certificate package is set
 * before each export.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using BitMiracle.LibTiff.Classic;
using Data.Transfer.Enities;
using Kim.Common.Infrastructure.Enums;
using Scanner.Engine.Dto;
using Scanner.Engine.Exceptions;
using Scanner.Engine.Services;
using Xunit;

namespace Scanner.Tests.Engine
{
	public class ExportServiceTests : EngineTest
	{
		// A self-signed RSA certificate of the regional centre, valid from 2026 to 2099.
		private const string RsaCertificate = "MIIBmjCCAQOgAwIBAgIBAjANBgkqhkiG9w0BAQsFADASMRAwDgYDVQQDDAdSQ09JIDc3MCAXDTI2MDEwMTAwMDAwMFoYDzIwOTkwMTAxMDAwMDAwWjASMRAwDgYDVQQDDAdSQ09JIDc3MIGfMA0GCSqGSIb3DQEBAQUAA4GNADCBiQKBgQDeCYx+stuDPbnq69jLJAa+69YXWUPGM47oPDMT5ULzLxmfMYen86DU8YmVPaNtmlnGQp0CeL0vPL7ATfXjota/6k6wdKMfxE2CjKx2d0a1CEVFuvrKm9KdHiEdn8wPUn9GhFcOUjc+CZNOn7HYnfxaByLkKpj5BzhK/l6fxwODBQIDAQABMA0GCSqGSIb3DQEBCwUAA4GBACU9QfMqoSaZyNGyqiqlJ8oipCmN8R5zaIVrWVAsps7ltXxinGMnY8Gk9X+9hyigPLjUbD4vFF3MSOuBUU7Wj/WnhtE2Yg6xdDLDJSTStNMa6OplfIbkcSYgLOL99V2geFQk8dFYwKIWi6xmVdtI+lyFhaCMJ3a6jdOYhwL/ax3G";

		private readonly ExportService _service;

		private readonly DataPackageSerialiser _serialiser = new DataPackageSerialiser();

		private readonly ExportParams _parameters;

		public ExportServiceTests()
		{
			_service = new ExportService(Store, _serialiser, new ConfigurationService());
			_parameters = new ExportParams { Path = Store.Folder, Station = new Station { Region = 77, Ppe = 1234 }, Exam = Exam, Auditories = new List<Auditory>() };
		}

		private void SetPackage(string certificate) => Store.Change(s => s.CertPackage = new CertPackage { FileName = "rcoi.crs", Data = Convert.FromBase64String(certificate) });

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
			SetPackage(RsaCertificate);
			// Only rooms coded 2 and 1 are chosen; room 3 is left out of the export.
			_parameters.Auditories = rooms.Take(2).ToList();

			await _service.CreateCommonFileForExport(_parameters);

			DataPackage package;
			using (var stream = File.OpenRead(Directory.GetFiles(Store.Folder, "*.bnk").Single()))
				package = _serialiser.ReadDataPackageMetadata(stream);
			// The metadata carries the exam date as day.month.year text and subject code 1. It
			// lists the rooms sorted by code, 1 then 2, whatever order they were chosen in.
			Assert.Equal((77, 1234, "27.05.2027", 1, TypeFile.Archive), (package.RegionCode, package.StationCode, package.ExamDate, package.SubjectCode, package.File));
			Assert.Equal(new[] { 1, 2 }, package.Auditorium.Select(a => a.AuditoryCode));
			// Auditorium[1] is room 2, whose scans come out by blank number: Registration (1)
			// before AnswerBlank1 (2), though they were stored the other way round.
			Assert.Equal(new[] { BlankBarcodeType.Registration, BlankBarcodeType.AnswerBlank1 }, package.Auditorium[1].ScanDocuments.Select(d => d.DocType).ToArray());
			await new Scanner.Engine.ExamService.ExamService(Store).SaveCurrentAuditoryAsync(Exam, rooms[0]);
			// Both exported rooms carry an ExportDateTime and the unchosen room 3 does not. Saving
			// room 2 as the current room leaves its mark in place.
			Assert.Equal(new[] { true, true, false }, Store.Read(s => rooms.Select(r => s.Auditories.Single(a => a.Id == r.Id).ExportDateTime != null).ToArray()));
		}

		[Fact]
		public async Task WithEncryptionAPackageOfOtherThanRsaKeysIsRefused()
		{
			SetPackage(CertificateServiceTests.Valid);
			// The certificate of CertificateServiceTests.Valid is refused with
			// CertificatePackageKeyAlgoritmException, and no .bnk file is left behind.
			await Assert.ThrowsAsync<CertificatePackageKeyAlgoritmException>(() => _service.CreateCommonFileForExport(_parameters));
			Assert.Empty(Directory.GetFiles(Store.Folder, "*.bnk"));
		}

		[Fact]
		public void TheTestScanIsSavedAsOneTiffPageAScan()
		{
			// Builds a blank PNG 20 pixels high at the given width, so each page can be told apart
			// by its width.
			byte[] Page(int width)
			{
				using (var image = new Bitmap(width, 20))
				using (var stream = new MemoryStream())
				{
					image.Save(stream, ImageFormat.Png);
					return stream.ToArray();
				}
			}
			var file = Path.Combine(Store.Folder, "test.tiff");

			_service.SaveTestScanPackage(file, _parameters.Station, Exam, new[] { 10, 30 }.Select(w => new Scan { Image = new ScanImage { Data = Page(w) } }).ToList());

			using (var tiff = Tiff.Open(file, "r"))
			{
				Assert.Equal(2, tiff.NumberOfDirectories());
				tiff.SetDirectory(1);
				// Directory 1 is the second page, 30 pixels wide, so the pages keep the order of
				// the scans.
				Assert.Equal(30, tiff.GetField(TiffTag.IMAGEWIDTH)[0].ToInt());
			}
		}
	}
}

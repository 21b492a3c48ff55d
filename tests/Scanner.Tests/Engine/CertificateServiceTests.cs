/*
 * Checks that CertificateService refuses an expired certificate package, stores a valid one and
 * removes it on Delete. Each package is written from its base64 text to a file in the store folder
 * before Save reads it.
 */
using System;
using System.IO;
using System.Threading.Tasks;
using Kim.Common.Exceptions;
using Scanner.Engine.Dto;
using Scanner.Engine.Services;
using Xunit;

namespace Scanner.Tests.Engine
{
	public class CertificateServiceTests : EngineTest
	{
		private readonly CertificateService _service;

		public CertificateServiceTests() => _service = new CertificateService(Store);

		// Self-signed certificates of the regional centre, valid in 2020 and from 2026 to 2099.
		private const string Expired = "MIIBDzCBt6ADAgECAgEBMAoGCCqGSM49BAMCMBIxEDAOBgNVBAMMB1JDT0kgNzcwHhcNMjAwMTAxMDAwMDAwWhcNMjEwMTAxMDAwMDAwWjASMRAwDgYDVQQDDAdSQ09JIDc3MFkwEwYHKoZIzj0CAQYIKoZIzj0DAQcDQgAEuXNpLANoPurugHnt612u/fTTM4+ldaJ4agZpSPfnun2c+SiY5HhEMRYaZApLsNRROhLq94iQ7AAhNfI2bfAbHzAKBggqhkjOPQQDAgNHADBEAiBdhtMRTInTBtHbEmbaQkCBfAupJT8x3gB1uJ16nd0CBQIgDqlJ0okdGFnGoEg01BUnsxf9WdL9tjMzrjGuhyEHrQQ=";

		internal const string Valid = "MIIBEjCBuaADAgECAgEBMAoGCCqGSM49BAMCMBIxEDAOBgNVBAMMB1JDT0kgNzcwIBcNMjYwMTAxMDAwMDAwWhgPMjA5OTAxMDEwMDAwMDBaMBIxEDAOBgNVBAMMB1JDT0kgNzcwWTATBgcqhkjOPQIBBggqhkjOPQMBBwNCAAS5c2ksA2g+6u6Aee3rXa799NMzj6V1onhqBmlI9+e6fZz5KJjkeEQxFhpkCkuw1FE6Eur3iJDsACE18jZt8BsfMAoGCCqGSM49BAMCA0gAMEUCICh2S7y4xopoY7kMYOyKi62ej0XXsMeJSZe0pnYnn+0UAiEA5gNJxVRp/+D6PTDQKlLDHL1SiEELa4Pe7kL8/DrGrc0=";

		private string Package(string certificate)
		{
			// A new Guid name on each call keeps two packages in one test apart. The folder is
			// created in case nothing has been stored there yet.
			var file = Path.Combine(Store.Folder, Guid.NewGuid() + ".crs");
			Directory.CreateDirectory(Store.Folder);
			File.WriteAllBytes(file, Convert.FromBase64String(certificate));
			return file;
		}

		[Fact]
		public async Task AnExpiredPackageIsRefusedAndAValidOneKeptUntilDeleted()
		{
			var station = new Station { Region = 77, Ppe = 1 };
			Assert.Throws<CertificatePackageExpiredException>(() => _service.Save(Package(Expired), station));
			// A refused package leaves nothing stored, so Get still gives null.
			Assert.Null(await _service.Get());

			_service.Save(Package(Valid), station);
			Assert.Equal(2099, (await _service.Get()).ValidTo.Year);

			// Delete is given the exam's Id, and afterwards Get gives null again.
			await _service.Delete(Exam.Id);
			Assert.Null(await _service.Get());
		}
	}
}

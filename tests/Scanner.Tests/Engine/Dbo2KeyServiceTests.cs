/*
 * Tests Dbo2KeyService on key files written as JSON for region 77: handing out blank numbers for
 * printing, counting print runs, and refusing a key for another station. The constructor stores
 * station 77/1234 and keeps the last load error in _error, which is how a refused key shows up.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Kim.Common.Infrastructure.Enums.Common;
using Newtonsoft.Json;
using Scanner.Engine.Core.Serializer;
using Scanner.Engine.Dto;
using Scanner.Engine.Services;
using Xunit;

namespace Scanner.Tests.Engine
{
	public class Dbo2KeyServiceTests : EngineTest
	{
		private readonly Dbo2KeyService _service;

		private Dbo2KeyLoadStatus? _error;

		public Dbo2KeyServiceTests()
		{
			Store.Change(s => s.Station = new Station { Region = 77, Ppe = 1234 });
			_service = new Dbo2KeyService(Store);
			_service.OnError += (status, file) => _error = status;
		}

		private void Load(int station, params string[] numbers)
		{
			var file = Path.Combine(Store.Folder, Guid.NewGuid() + ".dat");
			// Each key holds the given standard numbers plus one more number, 900, in
			// ChineNumbers.
			File.WriteAllText(file, JsonConvert.SerializeObject(new { RegionCode = 77, StationCode = station, IsStandartWaveType = true, Numbers = numbers, ChineNumbers = new[] { "900" } }));
			_service.LoadKey(file);
		}

		[Fact]
		public async Task NumbersForPrintAreHandedOutOnce()
		{
			Load(1234, "001", "002", "003");

			var first = await _service.GetNumbersForPrint(BlankKind.Default, 2);
			// With only one number left, asking for two gives an empty list rather than the one
			// that remains.
			var second = await _service.GetNumbersForPrint(BlankKind.Default, 2);
			var last = await _service.GetNumbersForPrint(BlankKind.Default, 1);

			Assert.Equal(new[] { "001", "002" }, first);
			Assert.Empty(second);
			Assert.Equal(new[] { "003" }, last);
			Assert.Equal(1, (await _service.GetNumbersInfo()).Single().AvalibleChine);
			Assert.Equal(0, (await _service.GetNumbersInfo()).Single().AvalibleStandart);
		}

		[Fact]
		public async Task APrintRunIsCountedAndARejectIsFinal()
		{
			Load(1234, "001", "002");
			var numbers = await _service.GetNumbersForPrint(BlankKind.Default, 2);
			await _service.SetNumbersPrinted(numbers);
			var run = (await _service.GetPrintStatistic()).Single();
			Assert.Equal(2, run.Count);

			await _service.SetNumbersStatusReject(new[] { "001" });
			await _service.SetStatusSuccess(run.SessionId);
			// The reject of 001, made before the run is marked successful, stays Reject; only 002
			// becomes Success.
			Assert.Equal(new[] { Dbo2NumberStatus.Reject, Dbo2NumberStatus.Success }, Store.Read(s => s.Dbo2.Numbers.Take(2).Select(n => n.Status).ToArray()));
		}

		[Fact]
		public async Task AKeyOfAnotherStationIsRefusedAndANewKeyDropsTheFreeNumbers()
		{
			Load(1, "001");
			Assert.Equal(Dbo2KeyLoadStatus.WrongStation, _error);
			Assert.False(await _service.HasKey());

			Load(1234, "001", "002");
			await _service.SetNumbersPrinted(await _service.GetNumbersForPrint(BlankKind.Default, 1));
			Load(1234, "001", "003");
			// The printed 001 is kept, once only, and the free 002 of the old key is dropped. The
			// new 003 and 900 are added.
			Assert.Equal(new[] { "001", "003", "900" }, Store.Read(s => s.Dbo2.Numbers.Select(n => n.Number).OrderBy(n => n).ToArray()));
			Assert.True(await _service.HasKey());
		}
	}
}

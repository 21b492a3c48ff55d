using Kim.Common.Configurations;
using Scanner.Engine.Core;
using Scanner.Engine.Services;
using Scheduler.Core.Enums;
using Xunit;

namespace Scanner.Tests.Engine
{
	public class ConfigurationTests
	{
		[Fact]
		public void SettingsGiveTheEncryptionExamTypeAndTheRegionsThatScanInTheRooms()
		{
			var configuration = new ConfigurationService();

			Assert.Equal(EncryptionType.Gost, configuration.EncryptionType);
			Assert.Equal(ExamType.Inner, configuration.ExamType);
			Assert.True(configuration.ScanInAuditory(78));
			Assert.False(configuration.ScanInAuditory(50));
			Assert.True(RegionSourceManager.GetSourceByRegion(50).IsOgePlus);
			Assert.False(RegionSourceManager.GetSourceByRegion(77).IsOgePlus);
		}
	}
}

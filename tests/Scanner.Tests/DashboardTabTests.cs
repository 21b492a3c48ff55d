/*
 * Tests the dashboard tab's data objects: a disk's temperature history read through the shared
 * Main client, and a tracing-level picker that edits the caller's dictionary of areas. The static
 * constructor writes DiskDescription as disks.xml before Main starts, so the first test sees one
 * disk with a three-sample SCT history.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Threading;
using ScannerComm;
using ScannerComm.Info.Settings;
using ScannerDashboardTab;
using ScannerDashboardTab.DataInfo;
using Xunit;

namespace Scanner.Tests
{
	public class DashboardTabTests
	{
		/// <summary>
		/// The disk's SCT history holds 37, -128 and 38. The temperature test relies on -128 being
		/// the invalid sample and on there being three samples.
		/// </summary>
		const string DiskDescription = @"<DiskServiceData>
  <Scanner><SelectedProfile>None</SelectedProfile></Scanner>
  <Cloud><Enabled>true</Enabled></Cloud>
  <Disks><DiskData>
    <Disk><DeviceIndex>2</DeviceIndex><Model>Example HDD</Model><DiskIdentify><SerialNumber>S1</SerialNumber></DiskIdentify></Disk>
    <Smart>
      <Attributes>
        <SmartAttributeThresholdPair><Attribute><Native><ID>5</ID><Flags>1</Flags><Value>100</Value><RawValue>8</RawValue></Native></Attribute><Threshold>10</Threshold></SmartAttributeThresholdPair>
        <SmartAttributeThresholdPair><Attribute><Native><ID>7</ID><Value>40</Value></Native></Attribute><Threshold>50</Threshold></SmartAttributeThresholdPair>
      </Attributes>
      <SctTemperatureHistory><short>37</short><short>-128</short><short>38</short></SctTemperatureHistory>
      <SctSampleIntervalMinutes>10</SctSampleIntervalMinutes>
    </Smart>
    <Meanings><Attributes><SmartMeaning><AttributeId>5</AttributeId><WarnAboveRaw>0</WarnAboveRaw></SmartMeaning></Attributes></Meanings>
  </DiskData></Disks>
</DiskServiceData>";

		static readonly string DescriptionFile = Path.Combine(Path.GetDirectoryName(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile), "disks.xml");

		// Main is the tab's one shared client: it starts once, on the description file beside the config file.
		static DashboardTabTests()
		{
			File.WriteAllText(DescriptionFile, DiskDescription);
			Main.Start();
			// Polls up to 100 times at 100 ms, about ten seconds at most, and then goes on whether
			// or not the service is running.
			for (var i = 0; i < 100 && Main.ServiceState != ServiceStates.Running; i++) Thread.Sleep(100);
		}

		[Fact]
		public void TheTemperatureHistoryFollowsTheSampleInterval()
		{
			var disk = new DiskDataInfo(Main.Store, Main.Store.GetFirstObject<ScannerComm.Info.DiskInfo>());
			Comm.Create().SetSctTemperatureSampleInterval(disk.DeviceId, 5);
			// UpdateStore is called so the new interval of 5 reaches the store before the samples
			// are read. Labels then step back by 5 from the newest, giving -10m, -5m, -0m. The
			// last sample, 38 °C, gives 38 × 9 / 5 + 32 = 100.4 °F.
			Main.UpdateStore(false, false);

			var samples = disk.SmartHealth.SctTemperatureHistorySamples.ToList();
			Assert.Equal(new[] { "-10m", "-5m", "-0m" }, samples.Select(s => s.Label));
			Assert.Equal(new[] { false, true, false }, samples.Select(s => s.IsInvalid));
			Assert.Equal(100.4, samples[2].TemperatureF.Value, 3);
		}
	}

	public class TracingAreasDataInfoTests
	{
		[Fact]
		public void TracingLevelChoiceIsWrittenToTheCallersAreas()
		{
			var areas = new Dictionary<string, TracingLevels> { ["Service"] = TracingLevels.Error, ["Disks"] = TracingLevels.Info };
			var picker = new TracingAreasDataInfo(areas, false);
			// Area names come back sorted, not in insertion order, and no level is checked until
			// an area is selected.
			Assert.Equal(new[] { "Disks", "Service" }, picker.AreaNames);
			Assert.False(picker.IsInformationalChecked || picker.TracingLevelsEnabled);

			picker.SelectedArea = "Disks";
			Assert.True(picker.IsInformationalChecked && picker.TracingLevelsEnabled);
			// Clearing verbose leaves Info in place, while checking Warning replaces it. Each
			// change is written straight into the caller's dictionary.
			picker.IsVerboseChecked = false;
			Assert.Equal(TracingLevels.Info, areas["Disks"]);
			picker.IsWarningChecked = true;
			Assert.Equal(TracingLevels.Warning, areas["Disks"]);
			Assert.False(new TracingAreasDataInfo(areas, true).IsEnabled);
		}
	}
}

using System;
using System.Collections.Generic;
using System.Linq;
using CoveUtil.DataInfo;
using CoveUtil.OmniStore;
using ScannerComm.Info;
using TreeItems = ScannerComm.StoreAccessors.TreeItems;

namespace ScannerDashboardTab.DataInfo
{
	/// <summary>
	/// One disk of the store, found by its device index, so it follows the disk across store
	/// mirrors. Any change of the disk, its settings or S.M.A.R.T. data raises all its properties.
	/// </summary>
	public class DiskDataInfo : BaseDataInfo
	{
		public DiskDataInfo(Store TheStore, ScannerComm.Info.DiskInfo Disk) : base(TheStore)
		{
			DeviceId = Disk.DeviceIndex;
			// The window listens for SctTemperatureHistorySamples, a property of SmartHealth, on this object.
			NoFilter = true;
			RegisterWatchType<ScannerComm.Info.DiskInfo>();
			RegisterWatchType<ScannerComm.Info.Settings.Disk>();
			RegisterWatchType<SmartDiskInfo>();
			RegisterWatchType<SmartMeanings>();
		}

		public int DeviceId { get; }

		/// <summary>The disk with its stored items; null once the disk has left the store.</summary>
		public TreeItems.DiskInfo TreeNode
		{
			get
			{
				var disk = Store.GetObjects<ScannerComm.Info.DiskInfo>().FirstOrDefault(d => d.DeviceIndex == DeviceId);
				return disk == null ? null : new TreeItems.DiskInfo(Store, disk);
			}
		}

		public string Caption => TreeNode?.Value.GetName(Store);

		/// <summary>The disk's stored settings, or new ones when it has none yet.</summary>
		public ScannerComm.Info.Settings.Disk DiskSettings => TreeNode?.DiskSettings.Item?.Value ?? new ScannerComm.Info.Settings.Disk();

		public SmartHealthDataInfo SmartHealth => new SmartHealthDataInfo(TreeNode?.SmartDiskInfo.Item, DiskSettings);

		protected override void OnWatchedChanged()
		{
			RaiseChanged("Caption", "DiskSettings", "SmartHealth", "SctTemperatureHistorySamples");
		}
	}

	/// <summary>A disk's S.M.A.R.T. attributes, judged with its interpretation and settings, and its temperature history.</summary>
	public class SmartHealthDataInfo
	{
		readonly TreeItems.SmartDiskInfo Node;
		readonly ScannerComm.Info.Settings.Disk Settings;

		public SmartHealthDataInfo(TreeItems.SmartDiskInfo Node, ScannerComm.Info.Settings.Disk Settings)
		{
			this.Node = Node;
			this.Settings = Settings;
		}

		/// <summary>Empty when the disk has no S.M.A.R.T. data.</summary>
		public IEnumerable<SmartAttributeDataInfo> Attributes =>
			Node == null ? Enumerable.Empty<SmartAttributeDataInfo>() : Node.Value.GetAttributes(Node.SmartMeaning.Item?.Value, Settings).Select(p => new SmartAttributeDataInfo(p)).ToList();

		public int SctSampleIntervalMinutes => Node?.Value.SctSampleIntervalMinutes ?? 0;

		/// <summary>Oldest first; each sample's time counts back from the newest one by the sample interval.</summary>
		public IEnumerable<SctTemperatureSample> SctTemperatureHistorySamples
		{
			get
			{
				var history = Node?.Value.SctTemperatureHistory ?? new short[0];
				return history.Select((t, i) => new SctTemperatureSample(t, (history.Length - 1 - i) * SctSampleIntervalMinutes, Node.Value.SctHistoryTime)).ToList();
			}
		}

		public class SctTemperatureSample
		{
			public SctTemperatureSample(short Temperature, int MinutesBeforeNewest, DateTime? NewestAt)
			{
				IsInvalid = Temperature == -128;
				TemperatureC = IsInvalid ? (double?)null : Temperature;
				IsTimeKnown = NewestAt.HasValue;
				// A sample of unknown time is labelled by its age, e.g. "-90m".
				Label = IsTimeKnown ? NewestAt.Value.AddMinutes(-MinutesBeforeNewest).ToString("g") : "-" + MinutesBeforeNewest + "m";
			}

			public bool IsInvalid { get; }
			public bool IsTimeKnown { get; }
			public string Label { get; }
			public double? TemperatureC { get; }
			public double? TemperatureF => TemperatureC * 9 / 5 + 32;
		}
	}

	/// <summary>The data of one S.M.A.R.T. attribute row.</summary>
	public class SmartAttributeDataInfo
	{
		public SmartAttributeDataInfo(SmartAttributeThresholdPair AttributeThresholdPair)
		{
			this.AttributeThresholdPair = AttributeThresholdPair;
		}

		public SmartAttributeThresholdPair AttributeThresholdPair { get; }

		/// <summary>"Past threshold", "Warning" or "OK", with the disk's ignored warnings applied.</summary>
		public string Status => AttributeThresholdPair.IsPastThreshold(false) ? "Past threshold" : AttributeThresholdPair.Attribute.HasWarning(false).Result ? "Warning" : "OK";
	}
}

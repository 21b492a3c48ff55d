// Stand-in for the disk service's client library ScannerComm: the stored settings
// (Info.Settings.*): the scanner's own, and per disk (stored under its DiskInfo).
using System;
using CoveUtil.OmniStore;

namespace ScannerComm.Info.Settings
{
	[Serializable]
	public class Scanner : IStorable
	{
		public bool IsTemperatureInFahrenheit { get; set; }
		/// <summary>A disk above this temperature is hot.</summary>
		public double HotTemperatureC { get; set; } = 50;
		/// <summary>The device profile chosen at first run; None until one is.</summary>
		public DeviceProfiles SelectedProfile { get; set; }

		public void UpdateSettings(DeviceProfiles profile) => SelectedProfile = profile;

		public enum DeviceProfiles { None, Default, Tablet, Laptop, Desktop, Server }
	}

	/// <summary>The cloud settings: the S.M.A.R.T. interpretation service and the opt-in to submit disk data.</summary>
	[Serializable]
	public class Cloud : IStorable
	{
		public bool Enabled { get; set; }
		public bool SubmitDiskData { get; set; }
		public bool BitFlockEulaAccepted { get; set; }
		/// <summary>The ID the interpretation service gave the submitted data; null until it has given one.</summary>
		public string BitFlockUid { get; set; }
	}

	[Serializable]
	public class Disk : IStorable
	{
		public string LocationCase { get; set; }
		public string LocationBay { get; set; }
		/// <summary>The S.M.A.R.T. warnings the user chose to ignore on this disk; null: none.</summary>
		public SmartWarningIgnore[] SmartWarningIgnores { get; set; }

		[Serializable]
		public class SmartWarningIgnore
		{
			public byte AttributeId { get; set; }
			/// <summary>For PermanentlyIgnore: the threshold used instead of the drive's (0: never past).</summary>
			public byte ThresholdValue { get; set; }
			/// <summary>For ThisValue and LastRawValue: the raw value when the warning was ignored.</summary>
			public string WarningValue { get; set; }
			public IgnoreTypes IgnoreType { get; set; }

			public enum IgnoreTypes
			{
				PermanentlyIgnore,
				/// <summary>Ignored while the raw value stays the same.</summary>
				ThisValue,
				/// <summary>Ignored while the raw value is not above the one ignored.</summary>
				LastRawValue
			}
		}
	}

	/// <summary>The result of the last surface check of a disk.</summary>
	[Serializable]
	public class DiskCheckInfo : IStorable
	{
		public bool IsUnhealthy { get; set; }
	}
}

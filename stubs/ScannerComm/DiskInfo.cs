// Stand-in for the disk service's client library ScannerComm: Info.DiskInfo, one stored disk.
using System;
using System.Threading.Tasks;
using CoveUtil.OmniStore;

namespace ScannerComm.Info
{
	[Serializable]
	public class DiskInfo : IStorable
	{
		public int DeviceIndex { get; set; }
		public ulong Size { get; set; }
		public PowerModes PowerMode { get; set; }
		/// <summary>The drive's own identify data; null when the drive gave none.</summary>
		public DiskIdentifyData? DiskIdentify { get; set; }
		public string SerialNumber { get; set; }
		public string Model { get; set; }
		public string FirmwareRevision { get; set; }
		public PassthroughMethods? PassthroughMethod { get; set; }
		public InterfaceTypes InterfaceType { get; set; }
		public uint BytesPerSector { get; set; }

		/// <summary>The model (identify data first) with the location from the disk's stored settings.</summary>
		public string GetName(Store store)
		{
			var model = (DiskIdentify?.Model ?? Model)?.Trim();
			var name = string.IsNullOrEmpty(model) ? "Disk " + DeviceIndex : model;
			var settings = store.GetFirstChild<Settings.Disk>(this);
			return string.IsNullOrEmpty(settings?.LocationCase) ? name : name + " (" + settings.LocationCase + ")";
		}

		/// <summary>True when the S.M.A.R.T. temperature is above the scanner settings' hot limit less the margin.</summary>
		public Task<bool> IsHot(Store store, double margin)
		{
			var smart = store.GetFirstChild<SmartDiskInfo>(this);
			var limit = store.GetFirstObject<Settings.Scanner>()?.HotTemperatureC;
			var temperature = smart?.TemperatureC(store.GetFirstChild<SmartMeanings>(smart), store.GetFirstChild<Settings.Disk>(this));
			return Task.FromResult(temperature.HasValue && limit.HasValue && temperature.Value > limit.Value - margin);
		}

		[Serializable]
		public struct DiskIdentifyData
		{
			public string SerialNumber { get; set; }
			public string Model { get; set; }
			public string Firmware { get; set; }
		}

		public enum PowerModes { Unknown, Active, Idle, Standby, Sleeping }

		public enum PassthroughMethods { Ata, Scsi, Sat, Nvme }

		public enum InterfaceTypes { Unknown, Ata, Sata, Scsi, Sas, Usb, Nvme }
	}
}

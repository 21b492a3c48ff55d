// Stand-in for the disk-scanning service itself, run in-process: it keeps the service's store of
// disks, S.M.A.R.T. data and settings, loaded from a disk-description file (XML, see
// DiskServiceData) that the user supplies, and writes every saved change back to that file.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Serialization;
using CoveUtil.OmniStore;
using ScannerComm.Info;

namespace ScannerComm
{
	public class DiskServiceData
	{
		public Info.Settings.Scanner Scanner { get; set; } = new Info.Settings.Scanner();
		public Info.Settings.Cloud Cloud { get; set; } = new Info.Settings.Cloud();
		public UpdateCheckInfo UpdateCheck { get; set; }
		public ActivationId Activation { get; set; }
		public List<DiskData> Disks { get; set; } = new List<DiskData>();

		public class DiskData
		{
			public DiskInfo Disk { get; set; }
			public SmartDiskInfo Smart { get; set; }
			public SmartMeanings Meanings { get; set; }
			public Info.Settings.Disk Settings { get; set; }
			public Info.Settings.DiskCheckInfo Check { get; set; }
		}
	}

	public class DiskService
	{
		static readonly XmlSerializer Serializer = new XmlSerializer(typeof(DiskServiceData));
		readonly string FileName;

		public Store Store { get; } = new Store();

		/// <summary>Starts the service on a disk-description file; throws when it is missing or unreadable.</summary>
		public DiskService(string fileName)
		{
			FileName = fileName;
			var data = Read();
			Store.Add(data.Scanner);
			Store.Add(data.Cloud);
			if (data.UpdateCheck != null) Store.Add(data.UpdateCheck);
			Store.Add(data.Activation ?? new ActivationId { Id = Guid.NewGuid() });
			foreach (var disk in data.Disks)
			{
				Store.Add(disk.Disk);
				if (disk.Settings != null) Store.Add(disk.Settings, disk.Disk);
				if (disk.Check != null) Store.Add(disk.Check, disk.Disk);
				if (disk.Smart == null) continue;
				Store.Add(disk.Smart, disk.Disk);
				if (disk.Meanings != null) Store.Add(disk.Meanings, disk.Smart);
			}
			if (data.Activation == null) Save();
		}

		DiskServiceData Read()
		{
			using (var stream = File.OpenRead(FileName))
				return (DiskServiceData)Serializer.Deserialize(stream);
		}

		void Save()
		{
			var data = Store.UsingLock(() => new DiskServiceData
			{
				Scanner = Store.GetFirstObject<Info.Settings.Scanner>(),
				Cloud = Store.GetFirstObject<Info.Settings.Cloud>(),
				UpdateCheck = Store.GetFirstObject<UpdateCheckInfo>(),
				Activation = Store.GetFirstObject<ActivationId>(),
				Disks = Store.GetObjects<DiskInfo>().Select(d =>
				{
					var smart = Store.GetFirstChild<SmartDiskInfo>(d);
					return new DiskServiceData.DiskData
					{
						Disk = d,
						Smart = smart,
						Meanings = smart == null ? null : Store.GetFirstChild<SmartMeanings>(smart),
						Settings = Store.GetFirstChild<Info.Settings.Disk>(d),
						Check = Store.GetFirstChild<Info.Settings.DiskCheckInfo>(d)
					};
				}).ToList()
			});
			using (var stream = File.Create(FileName))
				Serializer.Serialize(stream, data);
		}

		DiskInfo Disk(int deviceIndex) =>
			Store.GetObjects<DiskInfo>().FirstOrDefault(d => d.DeviceIndex == deviceIndex) ?? throw new ArgumentException("No disk has device index " + deviceIndex + ".");

		/// <summary>Puts the new item in place of the first one of its type under the parent.</summary>
		void Replace<T>(T item, IStorable parent) where T : class, IStorable
		{
			var old = parent == null ? Store.GetFirstObject<T>() : Store.GetFirstChild<T>(parent);
			if (old != null) Store.Remove(old);
			Store.Add(item, parent);
		}

		internal void SaveScannerSettings(Info.Settings.Scanner settings)
		{
			Replace(settings, null);
			Save();
		}

		internal void SaveDiskSettings(int deviceIndex, Info.Settings.Disk settings)
		{
			Replace(settings, Disk(deviceIndex));
			Save();
		}

		internal void SetCloudSettings(Info.Settings.Cloud settings)
		{
			Replace(settings, null);
			Save();
		}

		/// <summary>Reloads the disk's S.M.A.R.T. interpretation from the description file.</summary>
		internal void UpdateSmartMeaning(int deviceIndex)
		{
			var smart = Store.GetFirstChild<SmartDiskInfo>(Disk(deviceIndex)) ?? throw new InvalidOperationException("The disk has no S.M.A.R.T. data.");
			var meanings = Read().Disks.FirstOrDefault(d => d.Disk.DeviceIndex == deviceIndex)?.Meanings ?? throw new InvalidOperationException("No S.M.A.R.T. interpretation is known for this disk.");
			Replace(meanings, smart);
		}

		internal void SetSctTemperatureSampleInterval(int deviceIndex, int minutes)
		{
			if (minutes < 1) throw new ArgumentOutOfRangeException(nameof(minutes), "The interval is at least one minute.");
			var smart = Store.GetFirstChild<SmartDiskInfo>(Disk(deviceIndex)) ?? throw new InvalidOperationException("The disk has no S.M.A.R.T. data.");
			smart.SctSampleIntervalMinutes = minutes;
			Store.Update(smart);
			Save();
		}
	}
}

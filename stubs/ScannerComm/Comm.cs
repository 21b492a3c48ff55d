// Stand-in for the disk service's client library ScannerComm: Comm, the connection to the disk
// service, with its static connection state and the calls that change the service's data. The
// service it talks to is the in-process DiskService; the only connection type is Local.
using System;
using System.IO;
using System.Net;
using System.Runtime.Serialization.Formatters.Binary;
using CoveUtil;
using CoveUtil.OmniStore;

namespace ScannerComm
{
	public enum TracingLevels { Verbose, Info, Warning, Error }

	public class ConnectionTypeChangedEventArgs : EventArgs
	{
	}

	public class Comm
	{
		public enum ConnectionTypes { Local, Remote }

		static DiskService Service;
		static readonly WeakHandlers<ConnectionTypeChangedEventArgs> ConnectionTypeChangedHandlers = new WeakHandlers<ConnectionTypeChangedEventArgs>();

		public static ConnectionTypes ConnectionType { get; private set; }
		public static DateTime LastSuccessfulPing { get; private set; }
		/// <summary>The credentials to connect with; null: the current Windows account.</summary>
		public static NetworkCredential ClientCredentials { get; set; }

		public static event EventHandler<ConnectionTypeChangedEventArgs> ConnectionTypeChangedWeak
		{
			add { ConnectionTypeChangedHandlers.Add(value); }
			remove { ConnectionTypeChangedHandlers.Remove(value); }
		}

		/// <summary>Connects to the service running on this computer.</summary>
		public static void Connect(DiskService service)
		{
			Service = service;
			LastSuccessfulPing = DateTime.Now;
			ConnectionType = ConnectionTypes.Local;
			ConnectionTypeChangedHandlers.Raise(null, new ConnectionTypeChangedEventArgs());
		}

		public static Comm Create()
		{
			if (Service == null) throw new InvalidOperationException("Not connected to the disk service.");
			LastSuccessfulPing = DateTime.Now;
			return new Comm();
		}

		/// <summary>What crosses the wire is a copy, never the caller's object.</summary>
		static T Copy<T>(T value)
		{
			var formatter = new BinaryFormatter();
			using (var stream = new MemoryStream())
			{
				formatter.Serialize(stream, value);
				stream.Position = 0;
				return (T)formatter.Deserialize(stream);
			}
		}

		public void SaveScannerSettings(Info.Settings.Scanner settings) => Service.SaveScannerSettings(Copy(settings));

		public void SaveDiskSettings(int deviceIndex, Info.Settings.Disk settings) => Service.SaveDiskSettings(deviceIndex, Copy(settings));

		public void SetCloudSettings(Info.Settings.Cloud settings) => Service.SetCloudSettings(Copy(settings));

		public void UpdateSmartMeaning(int deviceIndex) => Service.UpdateSmartMeaning(deviceIndex);

		public void SetSctTemperatureSampleInterval(int deviceIndex, int minutes) => Service.SetSctTemperatureSampleInterval(deviceIndex, minutes);

		/// <summary>Makes the client's store a copy of the service's; unless forced, only when it is behind.</summary>
		public void UpdateStore(Store mirror, bool force)
		{
			if (force || mirror.Revision != Service.Store.Revision) mirror.CopyFrom(Service.Store);
		}
	}
}

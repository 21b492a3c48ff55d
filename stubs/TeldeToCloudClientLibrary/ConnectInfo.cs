// Stand-in for the maker's cloud client library (TeldeToCloudClientLibrary): the stored state of
// the cloud connection. No cloud server is rebuilt: the disk service stand-in stores none, so
// the client reads "not connected".
using System;
using CoveUtil.OmniStore;

namespace TeldeToCloudClientLibrary.Comm.Info
{
	[Serializable]
	public class ConnectInfo : IStorable
	{
		public bool IsConnected { get; set; }
		public bool IsStoreInitialSynchronization { get; set; }
		public bool IsLicenseInitialSynchronization { get; set; }
	}
}

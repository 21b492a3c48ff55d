// Stand-in for the disk service's client library ScannerComm: the service's stored licence
// activation and update-check data.
using System;
using CoveUtil.OmniStore;

namespace ScannerComm.Info
{
	/// <summary>Identifies this installation to the licence validation.</summary>
	[Serializable]
	public class ActivationId : IStorable
	{
		public Guid Id { get; set; }
	}

	[Serializable]
	public class UpdateCheckInfo : IStorable
	{
		/// <summary>Updates and licences come through the cloud.</summary>
		public bool CloudUpdates { get; set; }
	}
}

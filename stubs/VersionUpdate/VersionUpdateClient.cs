// Stand-in for the maker's update and licensing client: the product's links, which the
// dashboard tab opens in the browser.
using System;

namespace Scanner
{
	public class VersionUpdateClient
	{
		public string AppName { get; set; }
		public Version AppVersion { get; set; }
		public string AppSummary { get; set; }
		public VersionUpdateClientType Type { get; set; }
		public Uri ProductUpgradeUrl { get; set; }
		public Uri DownloadUrl { get; set; }
		public Uri SupportUrl { get; set; }
		public Uri ManageMyAccountUrl { get; set; }

		public enum VersionUpdateClientType { Scanner }
	}
}

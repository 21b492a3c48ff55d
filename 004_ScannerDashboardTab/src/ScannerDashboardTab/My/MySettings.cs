using System;
using System.Configuration;
using System.IO;

namespace ScannerDashboardTab
{
	/// <summary>The tab's settings, read from the application's config file (Scanner.UI.exe.config in the dashboard).</summary>
	public sealed class MySettings : ApplicationSettingsBase
	{
		static readonly MySettings defaultInstance = (MySettings)Synchronized(new MySettings());

		public static MySettings Default => defaultInstance;

		/// <summary>The disk service's disk-description file; a relative path is taken from the config file's folder.</summary>
		[ApplicationScopedSetting]
		[DefaultSettingValue("disks.xml")]
		public string DiskDescriptionFile => (string)this["DiskDescriptionFile"];

		internal string DiskDescriptionFilePath =>
			Path.Combine(Path.GetDirectoryName(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile), DiskDescriptionFile);
	}
}

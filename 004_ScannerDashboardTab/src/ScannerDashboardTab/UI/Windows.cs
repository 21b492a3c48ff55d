/*
 * Declares eleven windows for the tab, each only titled in its constructor: no content, sizing or
 * behaviour of their own.
 */
using System.Windows;

namespace ScannerDashboardTab.UI
{
	// The further windows of the tab (ScannerAppServices.Windows), each the plainest window.

	public class AdvancedSettings : Window { public AdvancedSettings() { Title = "Advanced Settings"; } }

	public class BurstTest : Window { public BurstTest() { Title = "Burst Test"; } }

	public class DiskControl : Window { public DiskControl() { Title = "Disk Control"; } }

	public class DiskDetails : Window { public DiskDetails() { Title = "Disk Details"; } }

	public class DiskSettings : Window { public DiskSettings() { Title = "Disk Settings"; } }

	public class FileScan : Window { public FileScan() { Title = "File Scan"; } }

	public class NotificationSettings : Window { public NotificationSettings() { Title = "Notification Settings"; } }

	public class NvmeHealth : Window { public NvmeHealth() { Title = "NVMe Health"; } }

	/// <summary>
	/// A separate, empty window; the interval is changed by SmartTemperatureHistorySetup.
	/// </summary>
	public class SctTemperatureSampleInterval : Window { public SctTemperatureSampleInterval() { Title = "Temperature Sample Interval"; } }

	/// <summary>
	/// Within ScannerDashboardTab.UI the simple name Settings binds to this class, so the scanner
	/// settings type there is written as ScannerComm.Info.Settings.Scanner.
	/// </summary>
	public class Settings : Window { public Settings() { Title = "Settings"; } }

	public class StartFileRecovery : Window { public StartFileRecovery() { Title = "Start File Recovery"; } }
}

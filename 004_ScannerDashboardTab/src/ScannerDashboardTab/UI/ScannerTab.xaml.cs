using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using CoveUtil.OmniStore.Accessors;
using Licensing;
using ScannerDashboardTab.DataInfo;

namespace ScannerDashboardTab.UI
{
	/// <summary>
	/// The dashboard tab: starts the disk service client (Main), shows the service's state and, once
	/// it runs licensed, the disks, opens the S.M.A.R.T. window of the chosen disk, and asks for a
	/// device profile while none is chosen.
	/// </summary>
	public partial class ScannerTab : UserControl
	{
		readonly SingleItem<ScannerComm.Info.DiskInfo> Disks = new SingleItem<ScannerComm.Info.DiskInfo>(Main.Store);
		readonly SingleItem<ScannerComm.Info.Settings.Scanner> ScannerSettings = new SingleItem<ScannerComm.Info.Settings.Scanner>(Main.Store);
		bool IsAskingProfile;

		public ScannerTab()
		{
			// The tab's own AppDomain has no WPF application until the tab makes one.
			if (System.Windows.Application.Current == null) new Application();
			InitializeComponent();
			Resources.MergedDictionaries.Add(Helpers.Themes.Current);
			DataContext = new ServiceConnectionDataInfo(Main.Store);
			Disks.Changed += (s, e) => Dispatcher.BeginInvoke(new Action(ShowDisks));
			ScannerSettings.Changed += (s, e) => Dispatcher.BeginInvoke(new Action(AskProfile));
			Main.Start();
		}

		void ShowDisks()
		{
			ListDisks.ItemsSource = Main.Store.GetObjects<ScannerComm.Info.DiskInfo>().Select(d => new DiskDataInfo(Main.Store, d)).ToList();
		}

		void AskProfile()
		{
			var Settings = ScannerSettings.Item;
			if (IsAskingProfile || Settings == null || Settings.SelectedProfile != ScannerComm.Info.Settings.Scanner.DeviceProfiles.None) return;
			IsAskingProfile = true;
			new InitialSettingsWindow { DataContext = Settings }.ShowDialog();
			IsAskingProfile = false;
			Main.UpdateStore(true, false);
		}

		private void ButtonSmart_Click(object sender, RoutedEventArgs e)
		{
			var Disk = ListDisks.SelectedItem as DiskDataInfo;
			if (Disk != null) new SmartDiskWindow { DataContext = Disk }.Show();
		}

		private void ButtonGetLicense_Click(object sender, RoutedEventArgs e)
		{
			Main.OpenWebsite(LicenseLinks.Create().DownloadUrl);
		}
	}
}

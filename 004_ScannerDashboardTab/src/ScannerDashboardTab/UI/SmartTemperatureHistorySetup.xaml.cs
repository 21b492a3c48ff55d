/*
 * Changes a disk's SCT sample interval: shows the current minutes once loaded; OK sends the parsed
 * value to the service, refreshes the store and closes.
 */
using System;
using System.Windows;
using ScannerDashboardTab;
using ScannerDashboardTab.DataInfo;
using ScannerDashboardTab.UI.Dialogs;

namespace Common
{
	/// <summary>Changes the sample interval of a disk's temperature history; DataContext is its DiskDataInfo.</summary>
	public partial class SmartTemperatureHistorySetup : Window
	{
		public SmartTemperatureHistorySetup()
		{
			InitializeComponent();
			Loaded += (s, e) => TextInterval.Text = ((DiskDataInfo)DataContext).SmartHealth.SctSampleIntervalMinutes.ToString();
		}

		private void ButtonOk_Click(object sender, RoutedEventArgs e)
		{
			var DiskDataInfo = (DiskDataInfo)DataContext;
			try
			{
				// Text that is no integer throws here, so the catch below shows the message
				// instead.
				if (!int.TryParse(TextInterval.Text, out var Minutes)) throw new FormatException("The interval is a number of minutes.");
				ScannerComm.Comm.Create().SetSctTemperatureSampleInterval(DiskDataInfo.DeviceId, Minutes);
				Main.UpdateStore(true, false);
				// On any failure above, the error dialog shows and the window stays open.
				Close();
			}
			catch (Exception ex)
			{
				StandardDialogs.ShowError("Error changing the interval.", ex);
			}
		}
	}
}

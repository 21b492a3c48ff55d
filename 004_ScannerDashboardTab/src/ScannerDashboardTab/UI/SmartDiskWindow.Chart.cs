/*
 * Fills the window's temperature-history chart from a disk's SCT samples and thins its horizontal
 * labels to at most 12 with an AxisLabelIntervalControl.
 */
using System.Linq;
using ScannerDashboardTab.DataInfo;
using ScannerDashboardTab.UI.Helpers.Chart;
using Telerik.Windows.Controls.ChartView;

namespace ScannerDashboardTab.UI
{
	public partial class SmartDiskWindow
	{
		/// <summary>Shows the disk's temperature history in the scanner settings' unit, one category per sample.</summary>
		private void SetupTemperatureHistoryChart(DiskDataInfo DiskDataInfo, ScannerComm.Info.Settings.Scanner Settings)
		{
			// Single throws unless the chart holds exactly one series.
			var Series = (LineSeries)ChartTemperatureHistory.Series.Single();
			Series.CategoryBinding = new PropertyNameDataPointBinding("Label");
			Series.ValueBinding = new PropertyNameDataPointBinding(Settings.IsTemperatureInFahrenheit ? "TemperatureF" : "TemperatureC");
			var Samples = DiskDataInfo.SmartHealth.SctTemperatureHistorySamples;
			Series.ItemsSource = Samples;

			_TemperatureHistoryLabelHelperH = new AxisLabelIntervalControl((CategoricalAxis)ChartTemperatureHistory.HorizontalAxis, 12);
			// 100 samples give an interval of (100 + 11) / 12 = 9; no samples give 1.
			_TemperatureHistoryLabelHelperH.Update(Samples.Count());
		}
	}
}

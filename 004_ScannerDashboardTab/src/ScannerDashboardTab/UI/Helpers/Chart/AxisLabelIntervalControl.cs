using System;
using Telerik.Windows.Controls.ChartView;

namespace ScannerDashboardTab.UI.Helpers.Chart
{
	/// <summary>Keeps a categorical axis readable: shows every n-th label, so that no more than MaxLabels show.</summary>
	public class AxisLabelIntervalControl
	{
		readonly CategoricalAxis Axis;
		readonly int MaxLabels;

		public AxisLabelIntervalControl(CategoricalAxis Axis, int MaxLabels)
		{
			this.Axis = Axis;
			this.MaxLabels = MaxLabels;
		}

		public void Update(int CategoryCount)
		{
			Axis.LabelInterval = Math.Max(1, (CategoryCount + MaxLabels - 1) / MaxLabels);
		}
	}
}

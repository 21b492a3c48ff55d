// Stand-in for Telerik UI for WPF (Telerik.Windows.Controls, Telerik.Windows.Controls.Chart):
// the button and the chart types the dashboard tab uses, under Telerik's XAML namespace. The
// button is WPF's; the chart holds its axes and series with their data but draws nothing (the
// chart renderer is not rebuilt).
using System.Collections;
using System.Collections.ObjectModel;
using System.Windows.Controls;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Controls")]
[assembly: XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Controls.ChartView")]

namespace Telerik.Windows.Controls
{
	public class RadButton : Button
	{
	}

	[ContentProperty("Series")]
	public class RadCartesianChart : Control
	{
		public ChartView.CartesianAxis HorizontalAxis { get; set; }
		public ChartView.CartesianAxis VerticalAxis { get; set; }
		public Collection<ChartView.ChartSeries> Series { get; } = new Collection<ChartView.ChartSeries>();
	}
}

namespace Telerik.Windows.Controls.ChartView
{
	public abstract class CartesianAxis
	{
	}

	public class CategoricalAxis : CartesianAxis
	{
		/// <summary>Every how many categories a label is shown.</summary>
		public int LabelInterval { get; set; } = 1;
	}

	public class LinearAxis : CartesianAxis
	{
	}

	public abstract class ChartSeries
	{
		public IEnumerable ItemsSource { get; set; }
	}

	public class LineSeries : ChartSeries
	{
		public PropertyNameDataPointBinding CategoryBinding { get; set; }
		public PropertyNameDataPointBinding ValueBinding { get; set; }
	}

	/// <summary>Reads a data point's value from the named property of its data item.</summary>
	public class PropertyNameDataPointBinding
	{
		public PropertyNameDataPointBinding(string propertyName)
		{
			PropertyName = propertyName;
		}

		public string PropertyName { get; }
	}
}

namespace Telerik.Charting
{
	public class DataPoint
	{
		public object DataItem { get; set; }
	}

	public class ContentNode
	{
		public object Content { get; set; }
	}

	public class AxisLabelModel : ContentNode
	{
	}
}

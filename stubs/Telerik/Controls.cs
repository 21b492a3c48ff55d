// Stand-in for Telerik UI for WPF (Telerik.Windows.Controls, Telerik.Windows.Controls.Chart):
// the button and the chart types the dashboard tab uses, under Telerik's XAML namespace. The
// button is WPF's; the chart holds its axes and series with their data and draws each line
// series as a plain line (no axes, labels or templates: the chart renderer is not rebuilt).
using System;
using System.Collections;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Media;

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
		public RadCartesianChart() => Series = new SeriesCollection(this);

		public ChartView.CartesianAxis HorizontalAxis { get; set; }
		public ChartView.CartesianAxis VerticalAxis { get; set; }
		public Collection<ChartView.ChartSeries> Series { get; }

		/// <summary>
		/// Draws each line series: one point per item in order across the width, its value, read
		/// through ValueBinding, up the height between the smallest and the largest value. An item
		/// whose value is null is left out: the line has a gap there.
		/// </summary>
		protected override void OnRender(DrawingContext drawingContext)
		{
			foreach (var series in Series.OfType<ChartView.LineSeries>().Where(s => s.ItemsSource != null && s.ValueBinding != null))
			{
				var values = series.ItemsSource.Cast<object>()
					.Select(item => item.GetType().GetProperty(series.ValueBinding.PropertyName).GetValue(item))
					.Select(value => value == null ? (double?)null : Convert.ToDouble(value)).ToList();
				if (values.Count < 2 || values.All(v => v == null))
					continue;
				double min = values.Min().Value, range = Math.Max(values.Max().Value - min, 1);
				var line = new StreamGeometry();
				using (var context = line.Open())
				{
					for (var i = 0; i < values.Count; i++)
					{
						if (values[i] == null)
							continue;
						var point = new Point(i * ActualWidth / (values.Count - 1), ActualHeight - (values[i].Value - min) / range * ActualHeight);
						if (i == 0 || values[i - 1] == null)
							context.BeginFigure(point, false, false);
						else
							context.LineTo(point, true, false);
					}
				}
				drawingContext.DrawGeometry(null, new Pen(Foreground, 1.5), line);
			}
		}

		private class SeriesCollection : Collection<ChartView.ChartSeries>
		{
			private readonly RadCartesianChart _chart;

			public SeriesCollection(RadCartesianChart chart) => _chart = chart;

			protected override void InsertItem(int index, ChartView.ChartSeries item)
			{
				item.Chart = _chart;
				base.InsertItem(index, item);
			}
		}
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
		private IEnumerable _itemsSource;

		internal RadCartesianChart Chart { get; set; }

		/// <summary>
		/// New items redraw the chart.
		/// </summary>
		public IEnumerable ItemsSource
		{
			get => _itemsSource;
			set
			{
				_itemsSource = value;
				Chart?.InvalidateVisual();
			}
		}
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

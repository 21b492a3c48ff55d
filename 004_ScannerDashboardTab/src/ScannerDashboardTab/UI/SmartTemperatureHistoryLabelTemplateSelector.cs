/*
 * Chooses a chart axis label template: the label's content is converted to text, and a leading
 * minus sign selects DateUnknownTemplate; anything else gets DateKnownTemplate.
 */
using System.Windows.Controls;
using System.Windows;
using Microsoft.VisualBasic.CompilerServices;
using Telerik.Charting;
namespace ScannerDashboardTab.UI
{

	public class SmartTemperatureHistoryLabelTemplateSelector : DataTemplateSelector
	{
		private DataTemplate _DateKnownTemplate;
		private DataTemplate _DateUnknownTemplate;

		public SmartTemperatureHistoryLabelTemplateSelector()
		{
		}

		public DataTemplate DateKnownTemplate
		{
			get
			{
				return _DateKnownTemplate;
			}
			set
			{
				_DateKnownTemplate = value;
			}
		}

		public DataTemplate DateUnknownTemplate
		{
			get
			{
				return _DateUnknownTemplate;
			}
			set
			{
				_DateUnknownTemplate = value;
			}
		}

		public override DataTemplate SelectTemplate(object item, DependencyObject container)
		{
			AxisLabelModel labelPoint = item as AxisLabelModel;
			// Items that are not AxisLabelModel instances fall back to the known-date template
			// rather than returning null.
			if (labelPoint == null)
				return DateKnownTemplate;

			// The Visual Basic runtime conversion is used so non-string content can still be
			// prefix-checked.
			if (Conversions.ToString(labelPoint.Content).StartsWith("-"))
			{
				return DateUnknownTemplate;
			}
			else
			{
				return DateKnownTemplate;
			}
		}
	}
}

/*
 * Chooses a chart point template from the SctTemperatureSample behind each DataPoint. An invalid
 * sample gets DateInvalidTemplate, a sample with unknown time gets DateUnknownTemplate, and every
 * other case gets DateKnownTemplate.
 */
using System.Windows.Controls;
using System.Windows;
using Telerik.Charting;
namespace ScannerDashboardTab.UI
{

	public class SmartTemperatureHistoryPointTemplateSelector : DataTemplateSelector
	{
		private DataTemplate _DateKnownTemplate;
		private DataTemplate _DateUnknownTemplate;
		private DataTemplate _DateInvalidTemplate;

		public SmartTemperatureHistoryPointTemplateSelector()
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

		public DataTemplate DateInvalidTemplate
		{
			get
			{
				return _DateInvalidTemplate;
			}
			set
			{
				_DateInvalidTemplate = value;
			}
		}

		public override DataTemplate SelectTemplate(object item, DependencyObject container)
		{
			DataPoint dataPoint = item as DataPoint;
			// A non-DataPoint item defaults to the known-date template.
			if (dataPoint == null)
				return DateKnownTemplate;

			DataInfo.SmartHealthDataInfo.SctTemperatureSample sctTempPoint = dataPoint.DataItem as DataInfo.SmartHealthDataInfo.SctTemperatureSample;
			// Points bound to some other data type also default to the known-date template.
			if (sctTempPoint == null)
				return DateKnownTemplate;

			// Invalidity is checked before time knowledge, so an invalid sample never reaches the
			// known or unknown templates.
			if (sctTempPoint.IsInvalid)
				return DateInvalidTemplate;

			if (sctTempPoint.IsTimeKnown)
			{
				return DateKnownTemplate;
			}
			else
			{
				return DateUnknownTemplate;
			}
		}
	}
}

/*
 * A text block preset to font size 16, semibold, with 8 units of space below.
 */
using System.Windows;
using System.Windows.Controls;

namespace ScannerDashboardTab.UI.Controls
{
	/// <summary>A window's section title.</summary>
	public class SectionHeader2 : TextBlock
	{
		public SectionHeader2()
		{
			FontSize = 16;
			FontWeight = FontWeights.SemiBold;
			Margin = new Thickness(0, 0, 0, 8);
		}
	}
}

using System.Windows.Controls;

namespace ScannerDashboardTab.UI.Controls
{
	/// <summary>One S.M.A.R.T. attribute row; its DataContext is a SmartAttributeDataInfo.</summary>
	public partial class SmartAttribute : UserControl
	{
		public SmartAttribute()
		{
			InitializeComponent();
		}
	}
}

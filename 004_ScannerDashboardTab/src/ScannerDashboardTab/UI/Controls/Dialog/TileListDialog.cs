using System.Windows.Controls;

namespace ScannerDashboardTab.UI.Controls.Dialog
{
	/// <summary>A list of tiles to choose one from; the tiles are its items, so SelectedItem is the chosen tile.</summary>
	public class TileListDialog : ListBox
	{
		public TileListDialog()
		{
			ItemsPanel = new ItemsPanelTemplate(new System.Windows.FrameworkElementFactory(typeof(WrapPanel)));
		}

		protected override bool IsItemItsOwnContainerOverride(object item) => item is TileItem;
	}

	public class TileItem : ListBoxItem
	{
		public TileItem()
		{
			Width = 120;
			Height = 80;
			Margin = new System.Windows.Thickness(4);
		}
	}
}

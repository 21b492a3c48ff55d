using System.Windows.Controls;

namespace Scanner.UI.Views
{
    /// <summary>
    /// Picks a sheet type for the selected images.
    /// </summary>
    public partial class SelectBlankTypeView : UserControl
    {
        public SelectBlankTypeView()
        {
            InitializeComponent();
        }
    }
}

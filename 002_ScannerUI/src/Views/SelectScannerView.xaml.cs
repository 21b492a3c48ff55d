using System.Windows.Controls;

namespace Scanner.UI.Views
{
    /// <summary>
    /// TODO
    /// </summary>
    public partial class SelectScannerView : UserControl
    {
        public SelectScannerView()
        {
            InitializeComponent();
        }
    }
}

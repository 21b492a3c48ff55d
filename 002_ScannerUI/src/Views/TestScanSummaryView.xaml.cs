using System.Windows.Controls;

namespace Scanner.UI.Views
{
    /// <summary>
    /// TODO
    /// </summary>
    public partial class TestScanSummaryView : UserControl
    {
        public TestScanSummaryView()
        {
            InitializeComponent();
        }
    }
}

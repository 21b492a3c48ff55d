using System.Windows.Controls;

namespace Scanner.UI.Views
{
    /// <summary>
    /// The remarks of the test scan and whether it can be completed.
    /// </summary>
    public partial class TestScanSummaryView : UserControl
    {
        public TestScanSummaryView()
        {
            InitializeComponent();
        }
    }
}

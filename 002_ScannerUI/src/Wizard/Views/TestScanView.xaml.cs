using System.Windows.Controls;

namespace Scanner.UI.Wizard.Views
{
    /// <summary>
    /// The test scan: the check tree that filters the thumbnails, the scanned thumbnails and the scan, save, finish and cancel buttons.
    /// </summary>
    public partial class TestScanView : UserControl
    {
        public TestScanView()
        {
            InitializeComponent();
        }
    }
}

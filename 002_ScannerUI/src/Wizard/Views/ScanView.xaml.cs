using System.Windows.Controls;

namespace Scanner.UI.Wizard.Views
{
    /// <summary>
    /// Scanning by room: the room and scanner with their actions, the room's counters and the scanned thumbnails.
    /// </summary>
    public partial class ScanView : UserControl
    {
        public ScanView()
        {
            InitializeComponent();
        }
    }
}

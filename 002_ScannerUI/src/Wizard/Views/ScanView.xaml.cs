using System.Windows.Controls;

namespace Scanner.UI.Wizard.Views
{
    /// <summary>
    /// TODO
    /// </summary>
    public partial class ScanView : UserControl
    {
        public ScanView()
        {
            InitializeComponent();
        }
    }
}

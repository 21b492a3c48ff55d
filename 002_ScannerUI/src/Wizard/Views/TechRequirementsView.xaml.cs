using System.Windows.Controls;

namespace Scanner.UI.Wizard.Views
{
    /// <summary>
    /// Technical preparation: the check list of date, scanner, calibration, test scan, certificates, token and protocol.
    /// </summary>
    public partial class TechRequirementsView : UserControl
    {
        public TechRequirementsView()
        {
            InitializeComponent();
        }
    }
}

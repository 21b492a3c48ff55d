using System.Windows.Controls;

namespace Scanner.UI.Views
{
    /// <summary>
    /// TODO
    /// </summary>
    public partial class CertPackageView : UserControl
    {
        public CertPackageView()
        {
            InitializeComponent();
        }
    }
}

using System.Windows.Controls;

namespace Scanner.UI.Views
{
    /// <summary>
    /// Loads, shows and deletes the regional centre's certificate package.
    /// </summary>
    public partial class CertPackageView : UserControl
    {
        public CertPackageView()
        {
            InitializeComponent();
        }
    }
}

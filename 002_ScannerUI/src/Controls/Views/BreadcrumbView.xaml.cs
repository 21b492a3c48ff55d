using System.Windows.Controls;

namespace Scanner.UI.Controls.Views
{
    /// <summary>
    /// The wizard's path, the free disk space and the About button.
    /// </summary>
    public partial class BreadcrumbView : UserControl
    {
        public BreadcrumbView()
        {
            InitializeComponent();
        }
    }
}

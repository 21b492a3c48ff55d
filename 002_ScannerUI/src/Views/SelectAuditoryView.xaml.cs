using System.Windows.Controls;

namespace Scanner.UI.Views
{
    /// <summary>
    /// TODO
    /// </summary>
    public partial class SelectAuditoryView : UserControl
    {
        public SelectAuditoryView()
        {
            InitializeComponent();
        }
    }
}

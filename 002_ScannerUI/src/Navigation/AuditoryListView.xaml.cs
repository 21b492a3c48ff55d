using System.Windows.Controls;

namespace Scanner.UI.Navigation
{
    /// <summary>
    /// TODO
    /// </summary>
    public partial class AuditoryListView : UserControl
    {
        public AuditoryListView()
        {
            InitializeComponent();
        }
    }
}

using System.Windows.Controls;

namespace Scanner.UI.Views
{
    /// <summary>
    /// The exam's rooms, shown in a scoped region, to pick, add, change or delete one.
    /// </summary>
    public partial class SelectAuditoryView : UserControl
    {
        public SelectAuditoryView()
        {
            InitializeComponent();
        }
    }
}

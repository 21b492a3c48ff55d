using System.Windows.Controls;

namespace Scanner.UI.Views
{
    /// <summary>
    /// TODO
    /// </summary>
    public partial class AddEditAuditoryView : UserControl
    {
        public AddEditAuditoryView()
        {
            InitializeComponent();
        }
    }
}

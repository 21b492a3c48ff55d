using System.Windows.Controls;

namespace Scanner.UI.Views
{
    /// <summary>
    /// The code and participant count of a new or changed room.
    /// </summary>
    public partial class AddEditAuditoryView : UserControl
    {
        public AddEditAuditoryView()
        {
            InitializeComponent();
        }
    }
}

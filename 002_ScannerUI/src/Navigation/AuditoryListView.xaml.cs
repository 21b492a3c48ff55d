using System.Windows.Controls;

namespace Scanner.UI.Navigation
{
    /// <summary>
    /// The rooms of the exam with their counts, export checks and select, edit and delete buttons.
    /// </summary>
    public partial class AuditoryListView : UserControl
    {
        public AuditoryListView()
        {
            InitializeComponent();
        }
    }
}

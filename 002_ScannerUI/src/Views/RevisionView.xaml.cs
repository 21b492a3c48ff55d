using System.Windows.Controls;

namespace Scanner.UI.Views
{
    /// <summary>
    /// The per-room summary of the answer-sheet packages found in a chosen folder.
    /// </summary>
    public partial class RevisionView : UserControl
    {
        public RevisionView()
        {
            InitializeComponent();
        }
    }
}

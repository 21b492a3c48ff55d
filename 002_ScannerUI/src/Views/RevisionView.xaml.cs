using System.Windows.Controls;

namespace Scanner.UI.Views
{
    /// <summary>
    /// TODO
    /// </summary>
    public partial class RevisionView : UserControl
    {
        public RevisionView()
        {
            InitializeComponent();
        }
    }
}

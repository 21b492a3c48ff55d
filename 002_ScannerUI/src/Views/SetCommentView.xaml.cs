using System.Windows.Controls;

namespace Scanner.UI.Views
{
    /// <summary>
    /// TODO
    /// </summary>
    public partial class SetCommentView : UserControl
    {
        public SetCommentView()
        {
            InitializeComponent();
        }
    }
}

using System.Windows.Controls;

namespace Scanner.UI.Views
{
    /// <summary>
    /// The comment on poor-quality images.
    /// </summary>
    public partial class SetCommentView : UserControl
    {
        public SetCommentView()
        {
            InitializeComponent();
        }
    }
}

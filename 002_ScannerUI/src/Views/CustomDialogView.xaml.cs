using System.Windows.Controls;

namespace Scanner.UI.Views
{
    /// <summary>
    /// TODO
    /// </summary>
    public partial class CustomDialogView : UserControl
    {
        public CustomDialogView()
        {
            InitializeComponent();
        }
    }
}

using System.Windows.Controls;

namespace Scanner.UI.Views
{
    /// <summary>
    /// A message with the buttons the caller passes.
    /// </summary>
    public partial class CustomDialogView : UserControl
    {
        public CustomDialogView()
        {
            InitializeComponent();
        }
    }
}

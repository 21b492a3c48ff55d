using System.Windows.Controls;

namespace Scanner.UI.Views
{
    /// <summary>
    /// Shows the help text of the current step.
    /// </summary>
    public partial class HelpView : UserControl
    {
        public HelpView()
        {
            InitializeComponent();
        }
    }
}

using System.Windows.Controls;

namespace Scanner.UI.Controls.Views
{
    /// <summary>
    /// The Back and Next buttons of the current step.
    /// </summary>
    public partial class ControlButtonsView : UserControl
    {
        public ControlButtonsView()
        {
            InitializeComponent();
        }
    }
}

using System.Windows.Controls;

namespace Scanner.UI.Wizard.Views
{
    /// <summary>
    /// TODO
    /// </summary>
    public partial class LoadKeyAndJournalsView : UserControl
    {
        public LoadKeyAndJournalsView()
        {
            InitializeComponent();
        }
    }
}

using System.Windows.Controls;

namespace Scanner.UI.Wizard.Views
{
    /// <summary>
    /// Loading the exam's access key and print journals, and the token check, each with its results.
    /// </summary>
    public partial class LoadKeyAndJournalsView : UserControl
    {
        public LoadKeyAndJournalsView()
        {
            InitializeComponent();
        }
    }
}

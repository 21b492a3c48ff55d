using System.Windows.Controls;

namespace Scanner.UI.Wizard.Views
{
    /// <summary>
    /// A new exam: the subject and exam date to create it from, with Back and Create.
    /// </summary>
    public partial class CreateExamView : UserControl
    {
        public CreateExamView()
        {
            InitializeComponent();
        }
    }
}

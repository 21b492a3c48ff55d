using System.Windows.Controls;

namespace Scanner.UI.Wizard.Views
{
    /// <summary>
    /// Exam selection: the station's exams with open, end and delete, and the station-wide actions.
    /// </summary>
    public partial class SelectExamView : UserControl
    {
        public SelectExamView()
        {
            InitializeComponent();
        }
    }
}

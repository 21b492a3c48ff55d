using System.Windows.Controls;

namespace Scanner.UI.Views
{
    /// <summary>
    /// Picks the reason the exam ended.
    /// </summary>
    public partial class EndExamView : UserControl
    {
        public EndExamView()
        {
            InitializeComponent();
        }
    }
}

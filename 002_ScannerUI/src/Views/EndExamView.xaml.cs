using System.Windows.Controls;

namespace Scanner.UI.Views
{
    /// <summary>
    /// TODO
    /// </summary>
    public partial class EndExamView : UserControl
    {
        public EndExamView()
        {
            InitializeComponent();
        }
    }
}

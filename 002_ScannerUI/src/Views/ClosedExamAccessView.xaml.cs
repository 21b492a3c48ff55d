using System.Windows.Controls;

namespace Scanner.UI.Views
{
    /// <summary>
    /// TODO
    /// </summary>
    public partial class ClosedExamAccessView : UserControl
    {
        public ClosedExamAccessView()
        {
            InitializeComponent();
        }
    }
}

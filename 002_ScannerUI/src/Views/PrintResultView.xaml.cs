using System.Windows.Controls;

namespace Scanner.UI.Views
{
    /// <summary>
    /// TODO
    /// </summary>
    public partial class PrintResultView : UserControl
    {
        public PrintResultView()
        {
            InitializeComponent();
        }
    }
}

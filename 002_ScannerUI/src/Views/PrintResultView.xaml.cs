using System.Windows.Controls;

namespace Scanner.UI.Views
{
    /// <summary>
    /// Confirms whether the printed answer forms came out right or are rejects.
    /// </summary>
    public partial class PrintResultView : UserControl
    {
        public PrintResultView()
        {
            InitializeComponent();
        }
    }
}

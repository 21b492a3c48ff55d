using System.Windows.Controls;

namespace Scanner.UI.Views
{
    /// <summary>
    /// TODO
    /// </summary>
    public partial class TokenCheckResultView : UserControl
    {
        public TokenCheckResultView()
        {
            InitializeComponent();
        }
    }
}

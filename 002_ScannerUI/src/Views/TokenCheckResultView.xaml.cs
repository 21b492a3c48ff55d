using System.Windows.Controls;

namespace Scanner.UI.Views
{
    /// <summary>
    /// The result of a token check with the token and certificate details.
    /// </summary>
    public partial class TokenCheckResultView : UserControl
    {
        public TokenCheckResultView()
        {
            InitializeComponent();
        }
    }
}

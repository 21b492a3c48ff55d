using System.Windows.Controls;

namespace Scanner.UI.Views
{
    /// <summary>
    /// TODO
    /// </summary>
    public partial class ActivationCodeView : UserControl
    {
        public ActivationCodeView()
        {
            InitializeComponent();
        }
    }
}

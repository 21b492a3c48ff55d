using System.Windows.Controls;

namespace Scanner.UI.Views
{
    /// <summary>
    /// TODO
    /// </summary>
    public partial class KeyByPasswordView : UserControl
    {
        public KeyByPasswordView()
        {
            InitializeComponent();
        }
    }
}

using System.Windows.Controls;

namespace Scanner.UI.Controls.Views
{
    /// <summary>
    /// Interaction logic for HeaderView.xaml
    /// </summary>
    public partial class HeaderView : UserControl
    {
        /// <summary>
        /// Code-behind only loads the XAML; it holds no other logic.
        /// </summary>
        public HeaderView()
        {
            InitializeComponent();
        }
    }
}

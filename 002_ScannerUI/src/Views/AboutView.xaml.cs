using System.Windows.Controls;

namespace Scanner.UI.Views
{
    /// <summary>
    /// The station's name and version.
    /// </summary>
    public partial class AboutView : UserControl
    {
        public AboutView()
        {
            InitializeComponent();
        }
    }
}

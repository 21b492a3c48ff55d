using System.Windows.Controls;

namespace Scanner.UI.Views
{
    /// <summary>
    /// Picks a removable drive to save to.
    /// </summary>
    public partial class SelectDriverView : UserControl
    {
        public SelectDriverView()
        {
            InitializeComponent();
        }
    }
}

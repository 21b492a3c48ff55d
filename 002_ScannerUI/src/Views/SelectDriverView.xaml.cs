using System.Windows.Controls;

namespace Scanner.UI.Views
{
    /// <summary>
    /// TODO
    /// </summary>
    public partial class SelectDriverView : UserControl
    {
        public SelectDriverView()
        {
            InitializeComponent();
        }
    }
}

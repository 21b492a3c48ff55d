using System.Windows.Controls;

namespace Scanner.UI.Views
{
    /// <summary>
    /// TODO
    /// </summary>
    public partial class SelectBlankTypeView : UserControl
    {
        public SelectBlankTypeView()
        {
            InitializeComponent();
        }
    }
}

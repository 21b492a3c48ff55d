using System.Windows.Controls;

namespace Scanner.UI.Views
{
    /// <summary>
    /// TODO
    /// </summary>
    public partial class StationInfoView : UserControl
    {
        public StationInfoView()
        {
            InitializeComponent();
        }
    }
}

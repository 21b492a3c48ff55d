using System.Windows.Controls;

namespace Scanner.UI.Views
{
    /// <summary>
    /// The station's region and code, and its token when encryption is asymmetric.
    /// </summary>
    public partial class StationInfoView : UserControl
    {
        public StationInfoView()
        {
            InitializeComponent();
        }
    }
}

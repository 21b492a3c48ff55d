using System.Windows.Controls;

namespace Scanner.UI.Navigation
{
    /// <summary>
    /// TODO
    /// </summary>
    public partial class StatisticPanelView : UserControl
    {
        public StatisticPanelView()
        {
            InitializeComponent();
        }
    }
}

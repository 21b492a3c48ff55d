using System.Windows.Controls;

namespace Scanner.UI.Navigation
{
    /// <summary>
    /// The current room and its scan counters, each a button that filters the scans.
    /// </summary>
    public partial class StatisticPanelView : UserControl
    {
        public StatisticPanelView()
        {
            InitializeComponent();
        }
    }
}

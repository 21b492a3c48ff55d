using System.Windows.Controls;

namespace Scanner.UI.Views
{
    /// <summary>
    /// The remarks on the rooms' data, grouped by room, with the report and a jump to a room.
    /// </summary>
    public partial class NotificationsView : UserControl
    {
        public NotificationsView()
        {
            InitializeComponent();
        }
    }
}

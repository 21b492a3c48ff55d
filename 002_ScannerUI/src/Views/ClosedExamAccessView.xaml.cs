using System.Windows.Controls;

namespace Scanner.UI.Views
{
    /// <summary>
    /// Opens a closed exam after the token check and saves its protocol again.
    /// </summary>
    public partial class ClosedExamAccessView : UserControl
    {
        public ClosedExamAccessView()
        {
            InitializeComponent();
        }
    }
}

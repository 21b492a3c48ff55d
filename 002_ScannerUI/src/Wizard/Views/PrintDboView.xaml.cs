using System.Windows.Controls;

namespace Scanner.UI.Wizard.Views
{
    /// <summary>
    /// TODO
    /// </summary>
    public partial class PrintDboView : UserControl
    {
        public PrintDboView()
        {
            InitializeComponent();
        }
    }
}

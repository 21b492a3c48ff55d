using System.Windows.Controls;

namespace Scanner.UI.Wizard.Views
{
    /// <summary>
    /// Printing DBO No.2 blanks: printer, test print, key, token, printing from the key, print runs and the act.
    /// </summary>
    public partial class PrintDboView : UserControl
    {
        public PrintDboView()
        {
            InitializeComponent();
        }
    }
}

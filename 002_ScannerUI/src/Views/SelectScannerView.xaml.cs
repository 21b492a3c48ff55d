/*
 * Code-behind of the scanner picker: its constructor only loads the XAML-defined layout.
 */
using System.Windows.Controls;

namespace Scanner.UI.Views
{
    /// <summary>
    /// Picks the scanner.
    /// </summary>
    public partial class SelectScannerView : UserControl
    {
        public SelectScannerView()
        {
            InitializeComponent();
        }
    }
}

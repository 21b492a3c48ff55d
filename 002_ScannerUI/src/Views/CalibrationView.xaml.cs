using System.Windows.Controls;

namespace Scanner.UI.Views
{
    /// <summary>
    /// Asks to calibrate the scanner again with the staff calibration sheet.
    /// </summary>
    public partial class CalibrationView : UserControl
    {
        public CalibrationView()
        {
            InitializeComponent();
        }
    }
}

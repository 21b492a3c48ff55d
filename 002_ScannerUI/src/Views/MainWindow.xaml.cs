using System.Windows;

namespace Scanner.UI.Views
{
    /// <summary>
    /// The shell: the header, breadcrumb and control-button regions around the step region.
    /// </summary>
    public partial class MainWindow : Window
    {
        public MainWindow()
        {
            InitializeComponent();
        }
    }
}

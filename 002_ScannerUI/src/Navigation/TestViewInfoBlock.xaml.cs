using System.Windows.Controls;

namespace Scanner.UI.Navigation
{
    /// <summary>
    /// What to do in the test scan, with a button that opens the folder of test blanks.
    /// </summary>
    public partial class TestViewInfoBlock : UserControl
    {
        public TestViewInfoBlock()
        {
            InitializeComponent();
        }
    }
}

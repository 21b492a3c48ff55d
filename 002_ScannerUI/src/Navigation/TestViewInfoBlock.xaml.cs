using System.Windows.Controls;

namespace Scanner.UI.Navigation
{
    /// <summary>
    /// TODO
    /// </summary>
    public partial class TestViewInfoBlock : UserControl
    {
        public TestViewInfoBlock()
        {
            InitializeComponent();
        }
    }
}

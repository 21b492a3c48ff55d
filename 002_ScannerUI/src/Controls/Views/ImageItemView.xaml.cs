/*
 * Code-behind for one list entry; it adds a bool Selected dependency property, false by default,
 * that XAML can bind to show the entry's selected state.
 */
using System.Windows;
using System.Windows.Controls;

namespace Scanner.UI.Controls.Views
{
    /// <summary>
    /// Interaction logic for ImageItemView.xaml
    /// </summary>
    public partial class ImageItemView : UserControl
    {
        public ImageItemView()
        {
            InitializeComponent();
        }

        public bool Selected
        {
            get => (bool) GetValue(SelectedProperty);
            set => SetValue(SelectedProperty, value);
        }

        public static readonly DependencyProperty SelectedProperty =
            DependencyProperty.Register("Selected", typeof(bool), typeof(ImageItemView), new PropertyMetadata(false));
    }
}

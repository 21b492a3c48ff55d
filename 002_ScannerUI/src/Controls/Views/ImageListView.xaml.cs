/*
 * Code-behind for the image list control. It exposes a SelectionMode dependency property, Single
 * by default. When loaded, it hooks the view model's OnSelectAll event so the ListView's own
 * selection is filled from the view side.
 */
using System.Linq;
using System.Windows;
using System.Windows.Controls;

#pragma warning disable 649

namespace Scanner.UI.Controls.Views
{
    /// <summary>
    /// Interaction logic for ImageListView.xaml
    /// </summary>
    public partial class ImageListView : UserControl
    {
        public ImageListView()
        {
            InitializeComponent();
        }

        public SelectionMode SelectionMode
        {
            get => (SelectionMode) GetValue(SelectionModeProperty);
            set => SetValue(SelectionModeProperty, value);
        }

        public static readonly DependencyProperty SelectionModeProperty =
            DependencyProperty.Register("SelectionMode", typeof(SelectionMode), typeof(ImageListView),
                new PropertyMetadata(SelectionMode.Single));

        private void ImageListView_OnLoaded(object sender, RoutedEventArgs e)
        {
            // It subscribes only if the DataContext is already an ImageListViewModel at load time;
            // a context assigned later gets no handler.
            if (DataContext is ViewModels.ImageListViewModel vm)
            {
                vm.OnSelectAll += (s, arg) =>
                {
                    ListView.BeginInit();
                    // The cast in foreach expects every list item to be an ImageItemViewModel; an
                    // item of any other type throws InvalidCastException.
                    foreach (ViewModels.ImageItemViewModel item in ListView.Items)
                    {
                        ListView.SelectedItems.Add(item);
                    }

                    ListView.EndInit();
                    ListView.Focus();
                };
            }
        }
    }
}

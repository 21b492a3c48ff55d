/*
 * Code-behind for the preview buttons. It declares two double dependency properties for the image
 * container's actual height and width, to be bound from the layout. Each property's change
 * callback pushes the new value into the PreviewButtonsViewModel held in DataContext, passing
 * sizes that only the view knows on to the view model.
 */
using System.Windows;
using System.Windows.Controls;
using Scanner.UI.Controls.ViewModels;

#pragma warning disable 649

namespace Scanner.UI.Controls.Views
{
    /// <summary>
    /// Interaction logic for PreviewButtonsView.xaml
    /// </summary>
    public partial class PreviewButtonsView : UserControl
    {
        public PreviewButtonsView()
        {
            InitializeComponent();
        }

        public double ImageContanerActualHeight
        {
            get => (double)GetValue(ImageContanerActualHeightProperty);
            set => SetValue(ImageContanerActualHeightProperty, value);
        }

        public double ImageContainerActualWidth
        {
            get => (double)GetValue(ImageContainerActualWidthProperty);
            set => SetValue(ImageContainerActualWidthProperty, value);
        }

        /// <summary>
        /// The misspelt "Contaner" is part of the registered name, so XAML bindings must use that
        /// exact spelling.
        /// </summary>
        public static readonly DependencyProperty ImageContanerActualHeightProperty =
            DependencyProperty.Register("ImageContanerActualHeight", typeof(double), typeof(PreviewButtonsView),
                new FrameworkPropertyMetadata(ImageContainerActualHeightCallback));

        public static readonly DependencyProperty ImageContainerActualWidthProperty =
            DependencyProperty.Register("ImageContainerActualWidth", typeof(double), typeof(PreviewButtonsView),
                new FrameworkPropertyMetadata(ImageContainerActualWidthCallback));

        /// <summary>
        /// Runs on each value change; if the DataContext is not yet a PreviewButtonsViewModel, the
        /// value is dropped and only a later change reaches the view model.
        /// </summary>
        private static void ImageContainerActualHeightCallback(DependencyObject obj,
            DependencyPropertyChangedEventArgs dependencyPropertyChangedEventArgs)
        {
            if (!(obj is PreviewButtonsView vm)) return;
            if (!(vm.DataContext is PreviewButtonsViewModel viewModel)) return;
            viewModel.ImageContainerActualHeight = (double)dependencyPropertyChangedEventArgs.NewValue;
        }

        /// <summary>
        /// Follows the same path as the height callback, for the width value.
        /// </summary>
        private static void ImageContainerActualWidthCallback(DependencyObject obj,
            DependencyPropertyChangedEventArgs dependencyPropertyChangedEventArgs)
        {
            if (!(obj is PreviewButtonsView vm)) return;
            if (!(vm.DataContext is PreviewButtonsViewModel viewModel)) return;
            viewModel.ImageContainerActualWidth = (double)dependencyPropertyChangedEventArgs.NewValue;
        }
    }
}

/*
 * The overlay is one Border that the constructor adds to the grid's children. The two dependency
 * property callbacks push new values straight into that Border's Visibility and its TextBlock. No
 * template or binding connects them, so the overlay follows IsBusy and BusyText only through those
 * callbacks.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace Scanner.WpfUtils.Components
{
    /// <summary>
    /// A grid that, while IsBusy, covers its children with a translucent layer showing BusyText
    /// and taking the mouse, e.g. IsBusy="{Binding IsBusy}" BusyText="{Binding BusyText}".
    /// </summary>
    public class BusyIndicator : Grid
    {
        /// <summary>
        /// The callback runs only when the value changes, so the overlay starts Collapsed to match
        /// the default false.
        /// </summary>
        public static readonly DependencyProperty IsBusyProperty =
            DependencyProperty.Register(nameof(IsBusy), typeof(bool), typeof(BusyIndicator),
                new PropertyMetadata(false, (d, e) => ((BusyIndicator) d)._overlay.Visibility =
                    (bool) e.NewValue ? Visibility.Visible : Visibility.Collapsed));

        public static readonly DependencyProperty BusyTextProperty =
            DependencyProperty.Register(nameof(BusyText), typeof(string), typeof(BusyIndicator),
                new PropertyMetadata(null, (d, e) => ((BusyIndicator) d)._text.Text = (string) e.NewValue));

        private readonly TextBlock _text = new TextBlock
        {
            HorizontalAlignment = HorizontalAlignment.Center,
            VerticalAlignment = VerticalAlignment.Center,
            FontSize = 16
        };

        private readonly Border _overlay;

        public BusyIndicator()
        {
            // An alpha of 160 of 255 is about 63% opaque white: it dims the content but leaves it
            // readable. The non-null background makes the Border hit-testable, so clicks stop at
            // the overlay.
            _overlay = new Border
            {
                Background = new SolidColorBrush(Color.FromArgb(160, 255, 255, 255)),
                Child = _text,
                Visibility = Visibility.Collapsed
            };
            // Children declared in XAML are added after the overlay, so only the maximum ZIndex
            // keeps it drawn on top of them.
            SetZIndex(_overlay, int.MaxValue);
            // Grid clamps a span to the rows and columns that exist, so 100 covers any grid up to
            // that size, including one with no definitions.
            SetRowSpan(_overlay, 100);
            SetColumnSpan(_overlay, 100);
            Children.Add(_overlay);
        }

        public bool IsBusy
        {
            get => (bool) GetValue(IsBusyProperty);
            set => SetValue(IsBusyProperty, value);
        }

        public string BusyText
        {
            get => (string) GetValue(BusyTextProperty);
            set => SetValue(BusyTextProperty, value);
        }
    }
}

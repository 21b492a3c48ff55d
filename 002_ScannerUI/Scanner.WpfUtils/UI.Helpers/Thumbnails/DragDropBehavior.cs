/*
 * Two attached bool properties add or remove static handlers on each element. A source records the
 * press point and the IDragable under it in static fields, then starts DoDragDrop once the mouse
 * moves past the system drag threshold. The item is packed under a format named by its DataType's
 * full name, and a target takes it only if its IDropable declares the same name, e.g. both
 * "System.String". A drop reported as Move makes the source call Remove on the dragged item.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using WpfUtils.Behaviors;

namespace UI.Helpers.Thumbnails
{
    /// <summary>
    /// Attached drag and drop for MVVM lists. On a drag source, pressing on an element whose
    /// DataContext is IDragable and moving the mouse starts a move of that item. On a drop target
    /// whose DataContext is IDropable, the dropped data goes to IDropable.Drop with the slot under
    /// the mouse: the index of the item there, one more past its middle, the item count below the
    /// last item.
    /// </summary>
    public static class DragDropBehavior
    {
        public static readonly DependencyProperty IsDragSourceProperty =
            DependencyProperty.RegisterAttached("IsDragSource", typeof(bool), typeof(DragDropBehavior),
                new PropertyMetadata(false, OnIsDragSourceChanged));

        public static readonly DependencyProperty IsDropTargetProperty =
            DependencyProperty.RegisterAttached("IsDropTarget", typeof(bool), typeof(DragDropBehavior),
                new PropertyMetadata(false, OnIsDropTargetChanged));

        /// <summary>
        /// Static, so every drag source shares one pending drag: each press overwrites it, and a
        /// press on something without an IDragable DataContext clears it.
        /// </summary>
        private static Point _start;
        private static IDragable _dragged;

        public static bool GetIsDragSource(DependencyObject d) => (bool) d.GetValue(IsDragSourceProperty);

        public static void SetIsDragSource(DependencyObject d, bool value) => d.SetValue(IsDragSourceProperty, value);

        public static bool GetIsDropTarget(DependencyObject d) => (bool) d.GetValue(IsDropTargetProperty);

        public static void SetIsDropTarget(DependencyObject d, bool value) => d.SetValue(IsDropTargetProperty, value);

        /// <summary>
        /// Removing before adding leaves exactly one subscription when true is set repeatedly.
        /// Preview events let the press register before child controls such as buttons handle it.
        /// </summary>
        private static void OnIsDragSourceChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (!(d is UIElement element)) return;
            element.PreviewMouseLeftButtonDown -= OnMouseDown;
            element.PreviewMouseMove -= OnMouseMove;
            if (!(bool) e.NewValue) return;
            element.PreviewMouseLeftButtonDown += OnMouseDown;
            element.PreviewMouseMove += OnMouseMove;
        }

        private static void OnIsDropTargetChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (!(d is UIElement element)) return;
            // WPF raises DragOver and Drop on an element only when AllowDrop is true, so it
            // follows the flag.
            element.AllowDrop = (bool) e.NewValue;
            element.DragOver -= OnDragOver;
            element.Drop -= OnDrop;
            if (!(bool) e.NewValue) return;
            element.DragOver += OnDragOver;
            element.Drop += OnDrop;
        }

        private static void OnMouseDown(object sender, MouseButtonEventArgs e)
        {
            _start = e.GetPosition(null);
            // OriginalSource is the deepest element hit, and its DataContext is inherited from the
            // item, so a press on text inside an item template still finds the item. A hit that is
            // not a FrameworkElement leaves nothing to drag.
            _dragged = (e.OriginalSource as FrameworkElement)?.DataContext as IDragable;
        }

        private static void OnMouseMove(object sender, MouseEventArgs e)
        {
            if (_dragged == null || e.LeftButton != MouseButtonState.Pressed) return;
            // Both offsets must stay under their thresholds to ignore the move. With 4 px
            // thresholds, a move of (3, 3) is ignored and (5, 0) starts the drag.
            var offset = e.GetPosition(null) - _start;
            if (Math.Abs(offset.X) < SystemParameters.MinimumHorizontalDragDistance &&
                Math.Abs(offset.Y) < SystemParameters.MinimumVerticalDragDistance) return;

            var item = _dragged;
            // Cleared before DoDragDrop, which blocks until the drop ends, so later mouse moves
            // cannot start a second drag of the same item.
            _dragged = null;
            var data = new DataObject(item.DataType.FullName, item);
            // A cancelled drag or a target that returned None leaves the item where it was.
            if (DragDrop.DoDragDrop((DependencyObject) sender, data, DragDropEffects.Move) == DragDropEffects.Move)
                item.Remove(item);
        }

        private static void OnDragOver(object sender, DragEventArgs e)
        {
            var dropable = (sender as FrameworkElement)?.DataContext as IDropable;
            // None shows the no-drop cursor. Marking the event handled keeps these effects from
            // being overwritten by default handling.
            e.Effects = dropable != null && e.Data.GetDataPresent(dropable.DataType.FullName)
                ? DragDropEffects.Move
                : DragDropEffects.None;
            e.Handled = true;
        }

        private static void OnDrop(object sender, DragEventArgs e)
        {
            if (!((sender as FrameworkElement)?.DataContext is IDropable dropable) ||
                !e.Data.GetDataPresent(dropable.DataType.FullName)) return;

            // A target that is not an ItemsControl passes -1. Setting Effects to Move here is what
            // DoDragDrop returns to the source, which triggers the source's Remove.
            dropable.Drop(e.Data.GetData(dropable.DataType.FullName), GetDropIndex(sender as ItemsControl, e));
            e.Effects = DragDropEffects.Move;
            e.Handled = true;
        }

        private static int GetDropIndex(ItemsControl list, DragEventArgs e)
        {
            if (list == null) return -1;
            // No container means the mouse is over empty space, e.g. below the last item, so the
            // data is appended at the end.
            if (!(ItemsControl.ContainerFromElement(list, (DependencyObject) e.OriginalSource) is FrameworkElement container))
                return list.Items.Count;

            var index = list.ItemContainerGenerator.IndexFromContainer(container);
            var position = e.GetPosition(container);
            var panel = VisualTreeHelper.GetParent(container);
            // Any other panel, or a vertical one, compares Y. For a 40 px high container at index
            // 2, a drop at y = 25 gives slot 3, and at y = 15 it gives slot 2.
            var horizontal = (panel as StackPanel)?.Orientation == Orientation.Horizontal ||
                             (panel as VirtualizingStackPanel)?.Orientation == Orientation.Horizontal ||
                             (panel as WrapPanel)?.Orientation == Orientation.Horizontal;
            var pastMiddle = horizontal ? position.X > container.ActualWidth / 2 : position.Y > container.ActualHeight / 2;
            return pastMiddle ? index + 1 : index;
        }
    }
}

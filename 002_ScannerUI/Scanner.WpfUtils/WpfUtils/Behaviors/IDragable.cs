using System;

namespace WpfUtils.Behaviors
{
    /// <summary>
    /// An item that UI.Helpers.Thumbnails.DragDropBehavior can drag: DataType is the data
    /// format, Remove is called on the dragged item after a completed move.
    /// </summary>
    public interface IDragable
    {
        Type DataType { get; }

        void Remove(object i);
    }
}

using System;

namespace WpfUtils.Behaviors
{
    /// <summary>
    /// A list that UI.Helpers.Thumbnails.DragDropBehavior drops into: it takes data of DataType
    /// at the slot index.
    /// </summary>
    public interface IDropable
    {
        Type DataType { get; }

        void Drop(object data, int index = -1);
    }
}

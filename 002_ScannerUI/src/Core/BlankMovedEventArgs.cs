/*
 * Event data: a moved item's id, plus optional ids to place it after or before.
 */
using System;
namespace Scanner.UI.Core
{
    public class BlankMovedEventArgs : EventArgs
    {
        public Guid Moved { get; set; }
        public Guid? MoveAfter { get; set; }
        public Guid? MoveBefore { get; set; }
    }
}

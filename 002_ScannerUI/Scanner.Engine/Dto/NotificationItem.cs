using Kim.Common.Infrastructure.Enums;

namespace Scanner.Engine.Dto
{
    /// <summary>
    /// A remark on the forms of a room.
    /// </summary>
    public class NotificationItem
    {
        public NotificationState State { get; set; }

        public string Message { get; set; }
    }
}

using System;
using System.Collections.Generic;
using System.Linq;
using Kim.Common.Infrastructure.Enums;
using Scanner.Engine.Dto;

namespace Scanner.Engine.Utils
{
    public static class NotificationExtensions
    {
        /// <summary>
        /// The messages of the errors among the notifications, one a line.
        /// </summary>
        public static string GetSummaryMessage(this IEnumerable<NotificationItem> notifications) =>
            string.Join(Environment.NewLine, notifications.Where(n => n.State == NotificationState.Error).Select(n => n.Message).Distinct());
    }
}

/*
 * Lists the remarks on a room's forms for the exam's subject.
 */
using System.Collections.Generic;
using Scanner.Engine.Dto;

namespace Scanner.Engine.Interfaces
{
    public interface INotificationService
    {
        IEnumerable<NotificationItem> GetNotifications(Auditory auditory, Subject subject);
    }
}

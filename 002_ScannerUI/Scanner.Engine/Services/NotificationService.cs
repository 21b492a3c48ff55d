/*
 * Builds the list of remarks that a room's scan screen and summaries show for one room and its
 * subject. Each check reads the room's stored statistic and adds one item in a fixed order. The
 * severity of the checks that can be downgraded is decided once, from the service-wide setting and
 * the room's own flag.
 */
using System.Collections.Generic;
using Kim.Common.Infrastructure.Enums;
using Scanner.Engine.Core;
using Scanner.Engine.Dto;
using Scanner.Engine.Extensions;
using Scanner.Engine.Interfaces;

namespace Scanner.Engine.Services
{
    /// <summary>
    /// The remarks on a room from its statistic. Once notifications are ignored, for the room or
    /// for all, its errors are warnings.
    /// </summary>
    public class NotificationService : INotificationService
    {
        private readonly IStatisticService _statisticService;

        public NotificationService(IStatisticService statisticService)
        {
            _statisticService = statisticService;
        }

        public IEnumerable<NotificationItem> GetNotifications(Auditory auditory, Subject subject)
        {
            // A room that has no statistic yet is checked against a new empty statistic instead of
            // failing on null.
            var statistic = auditory.Statistic ?? new AuditoryStatistic();
            // Only three items use this severity: missing forms, incomplete sets and uncommented
            // errors; the other items keep their fixed state.
            var error = _statisticService.IgnoreNotifications || auditory.IgnoreNotifications ? NotificationState.Warning : NotificationState.Error;
            var items = new List<NotificationItem>();
            // The items come out in the order the checks below run.
            void Add(NotificationState state, string message) => items.Add(new NotificationItem { State = state, Message = message });

            if (statistic.All == 0)
                Add(NotificationState.Warning, "Нет отсканированных изображений.");
            if (auditory.IsStaff && statistic.Forms == 0)
                Add(error, "Не отсканированы формы ППЭ.");
            // This runs only when the participant count is known. For example, 12 sets for 13
            // participants gives the warning "Комплектов бланков 12, участников 13."
            if (auditory.ParticipantCount > 0 && statistic.Works != auditory.ParticipantCount)
                Add(NotificationState.Warning, $"Комплектов бланков {statistic.Works}, участников {auditory.ParticipantCount}.");
            if (statistic.Incomplete > 0)
                Add(error, $"Неполных комплектов бланков {statistic.Incomplete} (в комплекте: {ScanRules.Mandatory(subject.BlankSetType).Describe()}).");
            if (statistic.Errors > 0)
                Add(error, $"Изображений с ошибками без комментария {statistic.Errors}.");
            // Commented images are reported only as information, apart from the error count above.
            if (statistic.Commented > 0)
                Add(NotificationState.Info, $"Изображений с комментарием {statistic.Commented}.");
            return items;
        }
    }
}

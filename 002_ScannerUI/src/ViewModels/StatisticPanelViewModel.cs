/*
 * On each navigation it reads the room, subject and active filter from the navigation parameters
 * and rebuilds the six counter items from the room's statistic. The item whose Filter equals the
 * active filter is marked selected. Because IsNavigationTarget returns true, every navigation to
 * this view reuses the same instance and simply refreshes it.
 */
using System.Collections.Generic;
using Prism.Regions;
using Scanner.Engine.Core;
using Scanner.Engine.Dto;
using UI.Helpers;

namespace Scanner.UI.ViewModels
{
    /// <summary>
    /// The counters of the current room; each is a filter of its scans, applied through
    /// GlobalCommands.FilterScansCommand with the item's Filter.
    /// </summary>
    public class StatisticPanelViewModel : PropertyChangedNotification, INavigationAware
    {
        public class Item
        {
            public string Title { get; set; }

            public int Count { get; set; }

            public Statistic Filter { get; set; }

            public bool IsSelected { get; set; }
        }

        public Auditory Auditory
        {
            get => GetValue(() => Auditory);
            set => SetValue(() => Auditory, value);
        }

        public Subject Subject
        {
            get => GetValue(() => Subject);
            set => SetValue(() => Subject, value);
        }

        public List<Item> Items
        {
            get => GetValue(() => Items);
            set => SetValue(() => Items, value);
        }

        public void OnNavigatedTo(NavigationContext navigationContext)
        {
            Auditory = navigationContext.Parameters.GetValue<Auditory>("auditory");
            Subject = navigationContext.Parameters.GetValue<Subject>("subject");
            var filter = navigationContext.Parameters.GetValue<Statistic>("filter");
            // Total has no item of its own, so it is shown as All. A Total filter thus selects
            // "Все изображения"; without this mapping no item would be selected.
            if (filter == Statistic.Total) filter = Statistic.All;
            // When there is no room or it has no statistic, a fresh AuditoryStatistic supplies the
            // counts.
            var statistic = Auditory?.Statistic ?? new AuditoryStatistic();
            Items = new List<Item>
            {
                new Item { Title = "Все изображения", Count = statistic.All, Filter = Statistic.All },
                new Item { Title = "Формы ППЭ", Count = statistic.Forms, Filter = Statistic.Forms },
                new Item { Title = "Работы участников", Count = statistic.Works, Filter = Statistic.Works },
                new Item { Title = "Неполные комплекты", Count = statistic.Incomplete, Filter = Statistic.Incomplete },
                new Item { Title = "Ошибки", Count = statistic.Errors, Filter = Statistic.Errors },
                new Item { Title = "С комментарием", Count = statistic.Commented, Filter = Statistic.Commented }
            };
            // At most one item is selected, since the six filters are distinct. A filter outside
            // these six leaves all of them unselected.
            Items.ForEach(i => i.IsSelected = i.Filter == filter);
        }

        public bool IsNavigationTarget(NavigationContext navigationContext) => true;

        public void OnNavigatedFrom(NavigationContext navigationContext)
        {
        }
    }
}

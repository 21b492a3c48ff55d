using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using Prism.Regions;
using Scanner.Engine.Dto;
using Scanner.WpfUtils.Commands;
using UI.Helpers;
using WpfUtils.Helpers;

namespace Scanner.UI.ViewModels
{
    /// <summary>
    /// The rooms of an exam. The rows raise the global select, edit and delete commands with their
    /// room; with the check column shown, the checked rooms go out through
    /// ExportAuditoryListChangedCommand on every change and on each navigation.
    /// </summary>
    public class AuditoryListViewModel : PropertyChangedNotification, INavigationAware
    {
        public AuditoryListViewModel()
        {
            CheckedChangedCommand = new RelayCommand(CheckedChanged);
        }

        public ICommand CheckedChangedCommand { get; }

        public Visibility CheckColumnVisibility
        {
            get => GetValue(() => CheckColumnVisibility);
            set => SetValue(() => CheckColumnVisibility, value);
        }

        public List<Auditory> Auditories
        {
            get => GetValue(() => Auditories);
            set => SetValue(() => Auditories, value);
        }

        public Subject Subject
        {
            get => GetValue(() => Subject);
            set => SetValue(() => Subject, value);
        }

        public void OnNavigatedTo(NavigationContext navigationContext)
        {
            CheckColumnVisibility = navigationContext.Parameters.GetValue<Visibility>("chkcolvis");
            Auditories = navigationContext.Parameters.GetValue<List<Auditory>>("auditories");
            Subject = navigationContext.Parameters.GetValue<Subject>("blankSetType");
            if (CheckColumnVisibility == Visibility.Visible) CheckedChanged();
        }

        public bool IsNavigationTarget(NavigationContext navigationContext) => true;

        public void OnNavigatedFrom(NavigationContext navigationContext)
        {
        }

        private void CheckedChanged() =>
            GlobalCommands.ExportAuditoryListChangedCommand.Execute(Auditories?.Where(a => a.IsChecked).ToList());
    }
}

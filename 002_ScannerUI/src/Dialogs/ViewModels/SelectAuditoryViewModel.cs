/*
 * Shows the current exam's auditoriums in an AuditoryListView hosted in the dialog's own region,
 * and lets the user add, edit, delete or pick one. While the dialog is open, its select, edit and
 * delete commands are registered with the GlobalCommands composite commands, so actions from the
 * list reach this class. They are unregistered on close. Load fetches and sorts the auditoriums
 * and navigates the "AuditoryList" region to show them; every add, edit or delete is followed by
 * Load. Picking an auditory closes the dialog with OK and the chosen "auditory".
 */
using Prism.Regions;
using Prism.Services.Dialogs;
using Scanner.Engine.Dto;
using Scanner.Engine.Events;
using Scanner.Engine.Interfaces;
using Scanner.Engine.Utils;
using Scanner.UI.Core;
using System;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using WpfUtils.Base;
using WpfUtils.Helpers;
using Scanner.UI.Navigation;
using Data.Transfer.Core.Blobs.Statictic.V1;
using Scanner.WpfUtils.Commands;
using Scanner.UI.ViewModels;
using Scanner.UI.Views;

namespace Scanner.UI.Dialogs.ViewModels
{
    public class SelectAuditoryViewModel : DialogViewModel
    {
        private readonly ExamInfo _examInfo;
        private readonly IDialogService _dialogService;
        private readonly IExamService _examService;

        private readonly ICommand _deleteAuditoryCommand;
        private readonly ICommand _editAuditoryCommand;
        private readonly ICommand _selectAuditoryCommand;

        public IRegionManager ScopeRegionManager
        {
            get => GetValue<IRegionManager>(() => ScopeRegionManager); set => SetValue(() => ScopeRegionManager, value);
        }

        public override string Title => "Список аудиторий";
        public ICommand NewAuditoryCommand { get; set; }

        public SelectAuditoryViewModel(IExamService examService, ExamInfo examInfo, IDialogService dialogService, IRegionManager regionManager)
        {
            _examService = examService;
            _examInfo = examInfo;
            _dialogService = dialogService;
            // A child region manager lets the "AuditoryList" region name used in Load exist in
            // this dialog without clashing with regions of the main window.
            ScopeRegionManager = regionManager.CreateRegionManager();
            _deleteAuditoryCommand = new RelayCommand<Auditory>(Delete, CanDelete);
            _editAuditoryCommand = new RelayCommand<Auditory>(Edit, CanEdit);
            _selectAuditoryCommand = new RelayCommand<Auditory>(SelectAuditory);

            NewAuditoryCommand = new RelayCommand(NewAuditory);
        }

        /// <summary>
        /// Mirrors the registrations in OnDialogOpened. Without this, the global commands would
        /// keep routing to this closed dialog's handlers.
        /// </summary>
        public override void OnDialogClosed()
        {
            GlobalCommands.DeleteAuditoryCommand.UnregisterCommand(_deleteAuditoryCommand);
            GlobalCommands.SelectAuditoryCommand.UnregisterCommand(_selectAuditoryCommand);
            GlobalCommands.EditAuditoryCommand.UnregisterCommand(_editAuditoryCommand);
            base.OnDialogClosed();
        }

        protected override void Commit()
        {
        }

        /// <summary>
        /// The commands are registered before the list loads, so they already work when the list
        /// view first appears.
        /// </summary>
        public override async void OnDialogOpened(IDialogParameters parameters)
        {
            GlobalCommands.SelectAuditoryCommand.RegisterCommand(_selectAuditoryCommand);
            GlobalCommands.EditAuditoryCommand.RegisterCommand(_editAuditoryCommand);
            GlobalCommands.DeleteAuditoryCommand.RegisterCommand(_deleteAuditoryCommand);
            await Load();
        }

        private bool CanEdit(Auditory arg)
        {
            return arg != null;
        }

        /// <summary>
        /// A null item means a new auditory; NewAuditory passes null. The existing codes of the
        /// current exam are sent along to the add/edit dialog, and AuditoryChangedCallback handles
        /// its result.
        /// </summary>
        private async void Edit(Auditory item)
        {
            var subject = _examInfo.CurrentSubject;
            var auditories = await _examService.GetExistingAuditoryCodesAsync(_examInfo.CurrentExam.Id);
            var parameters = new DialogParameters
                             {
                                 { "examId", _examInfo.CurrentExam.Id },
                                 { "auditory", item },
                                 { "subject", subject },
                                 { "auditories", auditories }
                             };
            _dialogService.ShowDialog(nameof(AddEditAuditoryView), parameters, AuditoryChangedCallback);
        }


        private async void AuditoryChangedCallback(IDialogResult result)
        {
            if (result.Result != ButtonResult.OK)
                return;

            var auditory = result.Parameters.GetValue<Auditory>("auditory");
            // Clears the export timestamp on every saved auditory, whether new or edited, before
            // it is stored and the list is reloaded.
            auditory.ExportDateTime = null;
            await _examService.AddOrUpdateAuditory(auditory);
            await Load();
        }

        private bool CanDelete(Auditory arg)
        {
            // Staff auditoriums can never be deleted. Others can be deleted only when they have no
            // statistic or when its All count is 0.
            return arg != null && !arg.IsStaff && (arg.Statistic == null || arg.Statistic.All == 0);

        }

        private async void Delete(Auditory obj)
        {
            if (MessageBox.Show($"Аудитория {obj.Code:0000} будет удалена.\n\rПродолжить?", "Удаление аудитории",
                                MessageBoxButton.YesNo,
                                MessageBoxImage.Question, MessageBoxResult.No) != MessageBoxResult.Yes)
                return;

            await _examService.DeleteAuditoryAsync(obj);
            // Cleared after any deletion, even when the deleted auditory was not the current one.
            _examInfo.CurrentAuditory = null;
            await Load();
        }

        private async Task Load()
        {
            var auditories = await _examService.GetAuditoriesAsync(_examInfo.CurrentExam);
            auditories.Sort(new AuditoryComparer());
            var p = new NavigationParameters
                    {
                        {"chkcolvis", Visibility.Collapsed},
                        {"auditories", auditories},
                        {"blankSetType", _examInfo.CurrentExam.Subject }
                    };
            // NavCallback ignores the result, so a failed navigation leaves the region unchanged
            // without any message.
            ScopeRegionManager.RequestNavigate("AuditoryList", new Uri(nameof(AuditoryListView), UriKind.RelativeOrAbsolute), NavCallback, p);
        }

        private void NavCallback(NavigationResult obj)
        {
        }

        private void NewAuditory()
        {
            Edit(null);
        }
        /// <summary>
        /// The only path that returns a selection, since Commit does nothing.
        /// </summary>
        private void SelectAuditory(Auditory auditory)
        {
            var result = new DialogResult(ButtonResult.OK);
            result.Parameters.Add("auditory", auditory);
            RaiseRequestClose(result);
        }
    }
}

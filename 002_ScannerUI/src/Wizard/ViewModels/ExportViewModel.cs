/*
 * Drives the export step of the scanning wizard: it loads the current exam's auditories, marks
 * which may be exported, and writes the checked ones into a result file in a folder obtained from
 * the export service. On navigation in, it registers its auditory commands with shared global
 * composite commands, loads the auditory list, the certificate package and, under GOST encryption,
 * the token, and it unregisters the commands on navigation out. The auditory list view reports
 * checked rows through ExportAuditoryListChangedCommand into _checkedAuditories, which Export
 * reads. When encryption is on, export is allowed only after a successful token check, and each
 * export or certificate reload resets that check. The step can also end the exam and offer the
 * generated protocol.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using Data.Transfer.Enities;
using Kim.Common;
using Kim.Common.Configurations;
using Kim.Common.Exceptions;
using Kim.Common.Infrastructure.Enums;
using Kim.Crypto.Interfaces;
using Kim.Crypto.Interfaces.Entities;
using Kim.Crypto.UI;
using Kim.Extension;
using Kim.ValidationMessage.Enums;
using Prism.Logging;
using Prism.Regions;
using Prism.Services.Dialogs;
using Scanner.Engine.Core;
using Scanner.Engine.Dto;
using Scanner.Engine.Exceptions;
using Scanner.Engine.Interfaces;
using Scanner.Engine.Utils;
using Scanner.UI.Base;
using Scanner.UI.Core;
using Scanner.UI.Dialogs.ViewModels;
using Scanner.UI.Dto;
using Scanner.UI.Extensions;
using Scanner.UI.Wizard.Helpers;
using Scanner.WpfUtils.Commands;
using Scanner.WpfUtils.CommandUtils;
using Scanner.WpfUtils.Resources;
using WpfUtils.Helpers;

namespace Scanner.UI.Wizard.ViewModels
{
    public class ExportViewModel : StepBaseViewModel, INavigationAware
    {
        public ExportView Resource
        {
            get => GetValue(() => Resource);
            set => SetValue(() => Resource, value);
        }

        /// <summary>
        /// Filled only in OnNavigatedTo, and only under GOST encryption; otherwise null. Under
        /// GOST, CanCheckToken needs it to be non-null.
        /// </summary>
        private ICspProvider _token;

        /// <summary>
        /// Set only by the list view's checked-changed command. It stays null until the first
        /// notification arrives, and CanExport reads that as nothing to export.
        /// </summary>
        private List<Auditory> _checkedAuditories;
        private readonly IDialogService _dialogService;
        private readonly IDataPackageSerialiser _dataPackageSerialiser;
        private readonly ICertificateService _certificateService;
        private readonly LogInFormService _logInFormService;
        private readonly ICommand _deleteCommand;
        private readonly ICommand _editCommand;
        private readonly ICommand _selectCommand;
        private readonly ICommand _exportAuditoryListChangedCommand;
        private readonly IConfigurationService _configurationService;
        private readonly IExportService _exportService;
        private readonly INotificationService _notificationService;
        private readonly IStatisticService _statisticService;
        private readonly IReportService _reportService;
        private ICommand _reviseCommand;

        public ICryptoService CryptoService { get; }
        public ExportViewModel(ExportView resource,
            IConfigurationService configurationService,
            IExportService exportService,
            INotificationService notificationService,
            IReportService reportService,
            IStatisticService statisticService,
            ExamInfo examInfo,
            IDialogService dialogService,
            IDataPackageSerialiser dataPackageSerialiser,
            ICertificateService certificateService,
            LogInFormService logInFormService,
            ICryptoService cryptoService
            )
        {
            Resource = resource;
            CryptoService = cryptoService;
            _configurationService = configurationService;
            _exportService = exportService;
            _notificationService = notificationService;
            _reportService = reportService;
            _statisticService = statisticService;
            ExamInfo = examInfo;
            _dialogService = dialogService;
            _dataPackageSerialiser = dataPackageSerialiser;
            _certificateService = certificateService;
            _logInFormService = logInFormService;

            // The handlers are created here but are attached to the global composite commands only
            // in OnNavigatedTo and detached in OnNavigatedFrom.
            _selectCommand = new RelayCommand<Auditory>(SelectAuditory);
            _editCommand = new RelayCommand<Auditory>(Edit, CanEdit);
            _deleteCommand = new RelayCommand<Auditory>(Delete, CanDelete);
            _exportAuditoryListChangedCommand = new RelayCommand<List<Auditory>>(CheckedChanged);
            ExportCommand = new RelayCommand(Export, CanExport);
            EndExamCommand = new RelayCommand(EndExam, CanEndExam);
            CheckTokenCommand = new RelayCommand(CheckToken, CanCheckToken);
            ViewCertPackageCommand = new RelayCommand(ViewCertificatePackage);
            _reviseCommand = new RelayCommand(Revise);
        }

        #region ui properties

        public override string Title => "Экспорт данных";

        public override string Description => string.Empty;

        public override ExamState CurrentState => ExamState.Export;

        public override StepType StepType => StepType.Organizator;

        public override string StepName => nameof(ExportView);

        public override bool IsControlButtonVisible => false;

        #endregion

        #region commands

        public ICommand CheckTokenCommand { get; set; }
        public ICommand ViewCertPackageCommand { get; set; }
        public ICommand EndExamCommand { get; set; }

        public ICommand ExportCommand { get; set; }

        #endregion

        #region data members

        public EncryptionType EncryptionType
        {
            get => GetValue(() => EncryptionType);
            set => SetValue(() => EncryptionType, value);
        }


        /// <summary>
        /// Has no backing value of its own, so LoadCertPackage raises its change notification by
        /// hand after CertPackage is replaced.
        /// </summary>
        public bool CertPackageLoaded => CertPackage != null;

        public CheckItem TokenCheckResult
        {
            get => GetValue(() => TokenCheckResult);
            set => SetValue(() => TokenCheckResult, value);
        }

        public CertPackage CertPackage
        {
            get => GetValue(() => CertPackage);
            set => SetValue(() => CertPackage, value);

        }

        public List<Auditory> Auditories
        {
            get => GetValue(() => Auditories);
            set => SetValue(() => Auditories, value);
        }

        public string InfoMsg
        {
            get => GetValue(() => InfoMsg);
            set => SetValue(() => InfoMsg, value);
        }

        #endregion

        private void CheckedChanged(List<Auditory> checkedAuditories)
        {
            _checkedAuditories = checkedAuditories;
        }
        /// <summary>
        /// Under GOST a token must already have been fetched; for other types no token is needed. A
        /// loaded certificate package is required in every case. Example: GOST with _token null
        /// gives false, whatever the package.
        /// </summary>
        private bool CanCheckToken()
        {
            return (_configurationService.EncryptionType != EncryptionType.Gost || _token != null)
                   && CertPackageLoaded;
        }
        private void CheckToken()
        {
            // Any state other than Success yields BreakingError, which CanExport treats the same
            // as no check at all.
            var check = _logInFormService.ShowDialog(false, GetHandle(), true);
            if (check.State != CheckTokenState.Success)
                TokenCheckResult = new CheckItem
                {
                    Result = CheckRuleResult.BreakingError,
                    Message = Resource.NeedRefreshTokenMsg
                };
            else
                TokenCheckResult = new CheckItem
                {
                    Result = CheckRuleResult.Succeed,
                    Message = Resource.TokenChecked,
                    Description = Resource.Attention
                };
        }


        /// <summary>
        /// Opens the revision dialog. The empty callback means its result is ignored.
        /// </summary>
        private void Revise()
        {
            _dialogService.ShowDialog(nameof(RevisionView),
                null,
                (r) => { });
        }
        private bool CanEndExam()
        {
            return ExamInfo.CurrentExam != null;
        }
        /// <summary>
        /// The order is reason, then driver; cancelling either returns before the busy indicator is
        /// shown. The report is built from the exam object before the service ends the exam. If
        /// building the report throws, EndExamAsync is never reached and CurrentExam is left
        /// unchanged.
        /// </summary>
        private async void EndExam()
        {
            if (!SelectEndExamReason(out var reason))
                return;
            var driver = SelectDriver();
            if (string.IsNullOrEmpty(driver))
                return;
            try
            {
                SetIsBusy("Формирование протокола...");
                var protocolFileName = await _reportService.BuildEndExamReport(ExamInfo.Station, ExamInfo.CurrentExam, reason, driver);
                ExamInfo.CurrentExam = await ExamService.EndExamAsync(ExamInfo.CurrentExam, reason);
                ReleaseIsBusy();
                ShowProtocol(protocolFileName);
            } catch (Exception e)
            {
                ReleaseIsBusy();
                ShowError(e);
            } 
        }

        /// <summary>
        /// Relies on Prism's modal ShowDialog running the callback before it returns, because the
        /// captured locals are read right after. Any result other than OK leaves the default reason
        /// and returns false.
        /// </summary>
        private bool SelectEndExamReason(out EndExamReason reason)
        {
            var result = default(EndExamReason);
            var dlgResult = false;

            var parameters = new DialogParameters()
            {
                {"station", ExamInfo.Station},
                {"exam", ExamInfo.CurrentExam}
            };

            _dialogService.ShowDialog(nameof(EndExamView), parameters, r =>
            {
                if (r.Result == ButtonResult.OK)
                {
                    result = r.Parameters.GetValue<EndExamReason>("reason");
                    dlgResult = true;
                }
            });
            reason = result;
            return dlgResult;
        }

        /// <summary>
        /// All three buttons close with OK. The first two carry a command plus the protocol path,
        /// and CustomDialogCallback runs that command after the dialog closes.
        /// </summary>
        private void ShowProtocol(string protocolFileName)
        {
            var buttons = new List<ButtonInfo>
            {
                new ButtonInfo
                {
                    Text = "Открыть папку",
                    ButtonResult = ButtonResult.OK,
                    Command = new RelayCommand<object>(OpenProtocolFolder),
                    CommandArgs = protocolFileName
                },
                new ButtonInfo
                {
                    Text = "Открыть протокол",
                    ButtonResult = ButtonResult.OK,
                    Command = new RelayCommand<object>(OpenProtocol),
                    CommandArgs = protocolFileName
                },
                new ButtonInfo { Text = "ОК", ButtonResult = ButtonResult.OK }
            };
            var parameters = new DialogParameters
            {
                {"caption", "Протокол проведения экзамена"},
                {"message", $"Протокол проведения экзамена и журнал работы станции успешно сохранены на флеш-накопитель."},
                {"image", MessageBoxImage.Asterisk},
                {"buttons", buttons}
            };
            _dialogService.ShowDialog(nameof(CustomDialogView), parameters, CustomDialogCallback);
        }

        private void OpenProtocolFolder(object fileName)
        {

            // The /select switch makes Explorer open the containing folder with the file
            // highlighted.
            Process.Start("explorer.exe", $"/select, {fileName}");
        }

        private void OpenProtocol(object fileName)
        {
            Process.Start($"{fileName}");
        }

        /// <summary>
        /// If the dialog returns no "button" parameter, or the chosen button has no command (as
        /// with "ОК"), the null-conditional calls do nothing.
        /// </summary>
        private void CustomDialogCallback(IDialogResult r)
        {
            var button = r.Parameters.GetValue<ButtonInfo>("button");
            button?.Command?.Execute(button.CommandArgs);
        }

        /// <summary>
        /// Returns an empty string on cancel, and also when OK comes back with an empty driver.
        /// EndExam treats either case as an abort.
        /// </summary>
        private string SelectDriver()
        {
            var driver = string.Empty;
            _dialogService.ShowDialog(nameof(SelectDriverView), null, (r) =>
            {
                if (r.Result == ButtonResult.OK)
                {
                    driver = r.Parameters.GetValue<string>("driver");
                }
            });
            return driver;
        }

        /// <summary>
        /// Reloading after the dialog also resets the token check through LoadCertPackage, so a
        /// fresh check is needed once the dialog closes.
        /// </summary>
        private async void ViewCertificatePackage()
        {
            _dialogService.ShowDialog(nameof(CertPackageView), null);
            await LoadCertPackage();
        }

        #region auditories

        private bool CanEdit(Auditory arg)
        {
            return arg != null;
        }

        /// <summary>
        /// The existing auditory codes for the exam are fetched first and passed to the dialog
        /// together with the edited item and the current subject.
        /// </summary>
        private async void Edit(Auditory item)
        {
            var subject = ExamInfo.CurrentSubject;
            var existsCodes = await ExamService.GetExistingAuditoryCodesAsync(ExamInfo.CurrentExam.Id);
            var parameters = new DialogParameters()
            {
                {"examId", ExamInfo.CurrentExam.Id},
                {"auditory", item},
                {"subject", subject},
                {"auditories", existsCodes }
            };
            _dialogService.ShowDialog(nameof(AddEditAuditoryView), parameters, AuditoryEditCallback);
        }

        /// <summary>
        /// Only OK saves. The export time is cleared before saving, so an edited auditory no longer
        /// carries the time of an earlier export. The list is then reloaded, which recomputes
        /// CanExport and the checks.
        /// </summary>
        private async void AuditoryEditCallback(IDialogResult result)
        {
            if (result.Result != ButtonResult.OK)
                return;
            Auditory auditory = result.Parameters.GetValue<Auditory>("auditory");
            auditory.ExportDateTime = null;
            await ExamService.AddOrUpdateAuditory(auditory);
            await LoadAuditories();
        }

        /// <summary>
        /// Staff auditories can never be deleted, and neither can any auditory with counted images.
        /// Example: Statistic.All = 3 gives false, while a null Statistic or a count of 0 allows
        /// deletion.
        /// </summary>
        private bool CanDelete(Auditory arg)
        {
            return arg != null
                   && !arg.IsStaff
                   && (arg.Statistic == null || arg.Statistic.All == 0);
        }

        private async void Delete(Auditory obj)
        {
            // The code is padded to four digits, so 12 is shown as 0012. No is the default button,
            // and anything except Yes cancels.
            if (MessageBox.Show($"Аудитория {obj.Code:0000} будет удалена.\n\rПродолжить?",
                    "Удаление аудитории", MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) != MessageBoxResult.Yes)
                return;
            await ExamService.DeleteAuditoryAsync(obj);
            // Clears the shared current auditory if it was the one deleted, so other steps do not
            // keep a reference to a removed record.
            if (ExamInfo.CurrentAuditory?.Id == obj.Id)
                ExamInfo.CurrentAuditory = null;
            await LoadAuditories();
        }

        /// <summary>
        /// Makes the chosen auditory current in the shared ExamInfo and steps the wizard back.
        /// </summary>
        private void SelectAuditory(Auditory auditory)
        {
            ExamInfo.CurrentAuditory = auditory;
            MovePrevious();
        }

        #endregion

        /// <summary>
        /// All conditions must hold: an exam exists, encryption is off or the last token check
        /// succeeded, and at least one auditory is checked. Example: after ResetTokenState with
        /// encryption on, the result is BreakingError, so this stays false until CheckToken
        /// succeeds.
        /// </summary>
        private bool CanExport()
        {
            if (ExamInfo.CurrentExam != null &&
                (EncryptionType == EncryptionType.Disabled ||
                TokenCheckResult?.Result == CheckRuleResult.Succeed) &&
                _checkedAuditories != null && _checkedAuditories.Any())
                return true;
            return false;
        }

        /// <summary>
        /// Collects .bnk files in the folder whose metadata matches the station's region and point
        /// code, the exam date formatted as dd.MM.yyyy, and the subject code, and that share at
        /// least one auditory code with the export set. Example: a file holding auditories 101 and
        /// 102 matches when 102 is being exported. Unreadable files are skipped one by one, and a
        /// failure to list the folder yields an empty result.
        /// </summary>
        private IEnumerable<string> GetOldFilesInFolder(string folder, List<Auditory> auditories)
        {
            try
            {
                var res = new List<string>();
                var files = Directory.GetFiles(folder, "*.bnk");
                foreach (var file in files)
                {
                    try
                    {
                        using (var fs = new FileStream(file, FileMode.Open, FileAccess.Read))
                        {
                            var package = _dataPackageSerialiser.ReadDataPackageMetadata(fs);
                            if (package.RegionCode == ExamInfo.Station.Region
                                && package.StationCode == ExamInfo.Station.Ppe
                                && package.ExamDate == ExamInfo.CurrentExam.ExamDate.ToString("dd.MM.yyyy")
                                && package.SubjectCode == ExamInfo.CurrentExam.Subject.Code
                                && package.Auditorium.Select(x => x.AuditoryCode).Intersect(
                                    auditories.Select(z => z.Code)).Any())
                                res.Add(file);
                        }
                    }
                    catch (Exception)
                    {
                    }
                }

                return res;
            }
            catch
            {
                return Enumerable.Empty<string>();
            }
        }

        private async void Export()
        {
            // A null path ends the method before the try block, so the token state is not reset
            // and the list is not reloaded.
            var path = _exportService.ExportResultFile(
                ExamInfo.Station.Region.Value,
                ExamInfo.Station.Ppe.Value,
                ExamInfo.CurrentExam.ExamDate);
            if (path == null)
                return;
            // Takes a copy, so later check changes from the list view cannot alter the set that is
            // being exported.
            var exporting = _checkedAuditories.ToList();
            var oldFiles = GetOldFilesInFolder(path, exporting);
            var all = Auditories;
            // The summary dialog is told whether older matching files exist. Declining it ends the
            // method with nothing written.
            if (!CommitExport(exporting, all, oldFiles.Any()))
                return;

            try
            {
                SetIsBusy("Выполняется экспорт результатов сканирования...");
                await _exportService.CreateCommonFileForExport(new ExportParams
                {
                    Path = path,
                    Station = ExamInfo.Station,
                    Exam = ExamInfo.CurrentExam,
                    Auditories = exporting,
                    Handle = GetHandle()
                });
                ReleaseIsBusy();

                // Old files are deleted only after the new common file has been created. If
                // creation throws, control goes to a catch block and the old files stay.
                await _exportService.DeleteOldFiles(oldFiles);

                MessageBox.Show(Application.Current.MainWindow, "Экспорт завершён!", "Экспорт данных", MessageBoxButton.OK, MessageBoxImage.Asterisk);
            }
            catch (CertificatePackageKeyAlgoritmException e)
            {
                ReleaseIsBusy();
                ShowError(e.Message);
            }
            catch (Exception e)
            {
                ReleaseIsBusy();
                ShowError(e);
            }
            finally
            {
                // Runs after success and after either failure. It forces a new token check and
                // reloads the list, so CanExport and the check marks are recomputed.
                ReleaseIsBusy();
                ResetTokenState();
                await LoadAuditories();
            }
        }

        /// <summary>
        /// Notifications are gathered for every auditory, not only the exporting ones, because
        /// ExportSummary.Build receives both lists. The return value is the user's answer from the
        /// summary shown by the export service.
        /// </summary>
        private bool CommitExport(List<Auditory> exporting, List<Auditory> all, bool hasOldFiles)
        {
            var notifications = all.ToDictionary(a => a, a => _notificationService.GetNotifications(a, ExamInfo.CurrentSubject));
            var allowedBlanks = _statisticService.GetAllowedBlankTypes(ExamInfo.CurrentSubject);
            var exportSummary = ExportSummary.Build(exporting, all, allowedBlanks, notifications);
            var parameters = new DialogParameters()
            {
                { "summary", exportSummary },
                { "subject", ExamInfo.CurrentSubject }, 
                { "hasOldFiles", hasOldFiles},
            };
            return _exportService.ShowSummary(parameters);
        }

        /// <summary>
        /// With encryption on, any earlier success is replaced by BreakingError.
        /// InvalidateRequerySuggested makes WPF re-query CanExecute, so buttons bound to these
        /// commands update at once.
        /// </summary>
        private void ResetTokenState()
        {
            if (EncryptionType != EncryptionType.Disabled)
                TokenCheckResult = new CheckItem
                {
                    Result = CheckRuleResult.BreakingError,
                    Message = Resource.NeedRefreshTokenMsg
                };
            CommandManager.InvalidateRequerySuggested();
        }

        /// <summary>
        /// Sorts the auditories with AuditoryComparer, then decides exportability for each one. No
        /// scanned images means it cannot be exported. Otherwise it can be exported and is
        /// pre-checked only if no notification is in the Error state. If some are, the summary of
        /// those notifications becomes the reason shown.
        /// </summary>
        private async Task LoadAuditories()
        {
            SetIsBusy("Загрузка списка аудиторий...");
            var auditories = await ExamService.GetAuditoriesAsync(ExamInfo.CurrentExam);
            auditories.Sort(new AuditoryComparer());
            foreach (var auditory in auditories)
            {
                if (auditory.Statistic.All == 0)
                {
                    auditory.CanExport = false;
                    auditory.ExportForbiddenReason = "Нет отсканированных изображений.";
                    continue;
                }
                var notifications = _notificationService.GetNotifications(auditory, ExamInfo.CurrentSubject).ToList();
                if (notifications.All(n => n.State != NotificationState.Error))
                {
                    auditory.CanExport = true;
                    auditory.IsChecked = true;
                }
                else
                {

                    auditory.CanExport = false;
                    auditory.ExportForbiddenReason = notifications.GetSummaryMessage();
                }
            }

            ReleaseIsBusy();

            // The list is published and then handed to the AuditoryListView in the
            // ExportAuditoryList region, with the checkbox column made visible.
            Auditories = auditories;
            var parameters = new NavigationParameters
            {
                {"chkcolvis", Visibility.Visible},
                {"auditories", Auditories},
                {"blankSetType", ExamInfo.CurrentSubject},
            };
            RegionManager.RequestNavigate(
                "ExportAuditoryList",
                new Uri(nameof(AuditoryListView), UriKind.RelativeOrAbsolute),
                parameters);
        }

        private async Task LoadCertPackage()
        {
            // Returns early when encryption is disabled, so CertPackage keeps its previous value
            // and the token state is not reset.
            if (EncryptionType == EncryptionType.Disabled)
                return;
            CertPackage = await _certificateService.Get();
            NotifyPropertyChanged(() => CertPackageLoaded);
            ResetTokenState();
        }


        /// <summary>
        /// EncryptionType must be set before LoadCertPackage, which returns early when it is
        /// Disabled. ResetTokenState runs last, so with encryption on, entering the step always
        /// requires a new token check.
        /// </summary>
        public async void OnNavigatedTo(NavigationContext navigationContext)
        {
            StepLoaded();
            EncryptionType = _configurationService.EncryptionType;
            GlobalCommands.SelectAuditoryCommand.RegisterCommand(_selectCommand);
            GlobalCommands.EditAuditoryCommand.RegisterCommand(_editCommand);
            GlobalCommands.DeleteAuditoryCommand.RegisterCommand(_deleteCommand);
            GlobalCommands.ExportAuditoryListChangedCommand.RegisterCommand(_exportAuditoryListChangedCommand);
            GlobalCommands.ReviseCommand.RegisterCommand(_reviseCommand);

            SetIsBusy("Обновление данных...");

            await LoadAuditories();

            if (EncryptionType != EncryptionType.Disabled)
            {
                await LoadCertPackage();
            }

            _token = EncryptionType == EncryptionType.Gost ? await ExamService.GetTokenAsync() : null;
            var vedType = _statisticService.GetVedType(ExamInfo.CurrentSubject);
            InfoMsg = string.Format(Resource.InfoMsg, vedType.GetDescription());
            ResetTokenState();

            ReleaseIsBusy();
        }

        /// <summary>
        /// Always true, so Prism reuses this instance when navigating back to the step instead of
        /// creating a new one.
        /// </summary>
        public bool IsNavigationTarget(NavigationContext navigationContext)
        {
            return true;
        }

        /// <summary>
        /// Detaches exactly the handlers attached in OnNavigatedTo, so global auditory commands no
        /// longer reach this step once it is left.
        /// </summary>
        public void OnNavigatedFrom(NavigationContext navigationContext)
        {
            GlobalCommands.SelectAuditoryCommand.UnregisterCommand(_selectCommand);
            GlobalCommands.EditAuditoryCommand.UnregisterCommand(_editCommand);
            GlobalCommands.DeleteAuditoryCommand.UnregisterCommand(_deleteCommand);
            GlobalCommands.ExportAuditoryListChangedCommand.UnregisterCommand(_exportAuditoryListChangedCommand);
            GlobalCommands.ReviseCommand.UnregisterCommand(_reviseCommand);
        }
    }
}

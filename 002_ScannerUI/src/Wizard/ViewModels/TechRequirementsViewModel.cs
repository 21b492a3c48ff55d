/*
 * Drives the wizard's technical-preparation step. It loads the exam checklist from the
 * requirements service and lets the operator confirm the system clock, choose a scanner and
 * calibrate it (recognition providers), and run a test scan. When encryption is on, it also lets
 * the operator view the certificate package and check the token, then builds and saves the
 * readiness protocol. Almost every action awaits the requirements service and replaces CheckList
 * with the checklist it returns, and each such replacement makes WPF re-query every command's
 * CanExecute. A one-second dispatcher timer keeps CurrentDateTime current while the step is shown.
 */
using System;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using System.Windows.Threading;
using Kim.Common.Configurations;
using Kim.Crypto.Interfaces;
using Kim.Crypto.UI;
using Prism.Regions;
using Prism.Services.Dialogs;
using Scanner.Engine.Core.Auditory;
using Scanner.Engine.Dto;
using Scanner.Engine.Enums;
using Scanner.Engine.Exceptions;
using Scanner.Engine.Interfaces;
using Scanner.UI.Base;
using Scanner.UI.Core;
using Scanner.UI.Dialogs.ViewModels;
using Scanner.UI.Wizard.Views;
using WpfUtils.Helpers;

namespace Scanner.UI.Wizard.ViewModels
{
    public class TechRequirementsViewModel : StepBaseViewModel, INavigationAware
    {
        private readonly ExamInfo _examInfo;
        private readonly ICryptoService _cryptoService;
        private readonly LogInFormService _logInFormService;
        private readonly IConfigurationService _configurationService;
        private readonly IScanManager _scanManager;
        private readonly IReportService _reportService;
        /// <summary>
        /// Ticks once a second on the UI dispatcher to refresh CurrentDateTime. It is created
        /// stopped, started in StepLoaded, and stopped by Unloaded or when OnNavigatedTo skips
        /// ahead.
        /// </summary>
        private readonly DispatcherTimer _timer;

        private readonly IDialogService _dialogService;

        public override string Title => "Техническая подготовка";

        public override string Description =>
            "Не позднее, чем за день до экзамена, необходимо завершить все действия по технической подготовке станции и напечатать протокол технической готовности.";

        public override Engine.Core.ExamState CurrentState => Engine.Core.ExamState.Tech;

        public override StepType StepType => StepType.Tech;

        public override string StepName => "TechRequirementsView";

        public override bool IsBackButtonVisible => false;

        public ICommand CheckDatetimeCommand
        {
            get;
            set;
        }

        public ICommand SelectScannerCommand
        {
            get;
            set;
        }

        public ICommand CalibrationCommand
        {
            get;
            set;
        }

        public ICommand TestScanCommand
        {
            get;
            set;
        }

        public ICommand ViewCertificatePackageCommand
        {
            get;
            set;
        }

        public ICommand CheckTokenCommand
        {
            get;
            set;
        }

        public ICommand SaveProtocolCommand
        {
            get;
            set;
        }

        public ICommand UnloadedCommand
        {
            get;
            set;
        }

        public ICommand OpenTestBlanksFolderCommand
        {
            get;
            set;
        }

        public Scanner.WpfUtils.Resources.TechRequirementsView Resouce
        {
            get;
        }

        public ICheckRequirementsService RequirementsService
        {
            get;
        }

        /// <summary>
        /// Copied from configuration in StepLoaded. None removes the certificate-package and token
        /// conditions from CanSaveProtocol and disables the certificate package command.
        /// </summary>
        public EncryptionType EncryptionType
        {
            get => GetValue(() => EncryptionType);
            set => SetValue(() => EncryptionType, value);
        }

        public DateTime CurrentDateTime
        {
            get => GetValue(() => CurrentDateTime);
            set => SetValue(() => CurrentDateTime, value);
        }

        /// <summary>
        /// Raises a change notification explicitly after SetValue, so bindings refresh whenever the
        /// list is assigned.
        /// </summary>
        public ObservableCollection<string> Scanners
        {
            get => GetValue(() => Scanners);
            set
            {
                SetValue(() => Scanners, value);
                NotifyPropertyChanged(() => Scanners);
            }
        }

        public Visibility CalibrationBlockVisibility => _scanManager?.ProviderType == ScanProviderType.Recogniton
            ? Visibility.Visible
            : Visibility.Collapsed;

        /// <summary>
        /// InvalidateRequerySuggested makes WPF re-run all CanExecute predicates. That is how the
        /// buttons enable as checklist flags turn true, for example SaveProtocol once the last
        /// requirement is met.
        /// </summary>
        public ExamCheckList CheckList
        {
            get => GetValue(() => CheckList);
            set
            {
                SetValue(() => CheckList, value);
                CommandManager.InvalidateRequerySuggested();

            }
        }

        /// <summary>
        /// Wires the dependencies and pairs each command with its predicate. The timer is
        /// configured here but not started until StepLoaded.
        /// </summary>
        public TechRequirementsViewModel(Scanner.WpfUtils.Resources.TechRequirementsView resouce, ICheckRequirementsService checkRequirementsService,
            IScanManager scanManager, IReportService reportService, IDialogService dialogService, ExamInfo examInfo, ICryptoService cryptoService, LogInFormService logInFormService, IConfigurationService configurationService)
        {
            _scanManager = scanManager;
            _reportService = reportService;
            _dialogService = dialogService;
            _examInfo = examInfo;
            _cryptoService = cryptoService;
            _logInFormService = logInFormService;
            _configurationService = configurationService;
            Resouce = resouce;

            RequirementsService = checkRequirementsService;

            _timer = new DispatcherTimer();
            _timer.Tick += timer_Tick;
            _timer.Interval = new TimeSpan(0,0,1);

            CheckDatetimeCommand =
              new RelayCommand<bool?>(SetDateTimeChecked, CanSetDateTimeChecked);
            SelectScannerCommand = new RelayCommand<string>(SetScanner, CanSetScanner);
            CalibrationCommand = new RelayCommand(CalibrateScanner, CanCalibrateScanner);
            TestScanCommand = new RelayCommand(TestScan, CanTestScan);
            ViewCertificatePackageCommand = new RelayCommand(ViewCertPackage, CanViewCertPackage);
            CheckTokenCommand = new RelayCommand(CheckToken, CanCheckToken);
            SaveProtocolCommand = new RelayCommand(SaveProtocol, CanSaveProtocol);
            UnloadedCommand = new RelayCommand(Unloaded);

            OpenTestBlanksFolderCommand = new RelayCommand(OpenTestFormsFolder);
        }

        private void OpenTestFormsFolder()
        {
            // Opens Explorer on the TestBlanks folder beside the application binaries.
            Process.Start("explorer", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestBlanks"));
        }

        private void Unloaded()
        {
            _timer?.Stop();
        }

        /// <summary>
        /// Nullable flags must be exactly true, so null counts as not done. Example: with
        /// EncryptionType None, a checked clock plus a completed test scan is enough. With any
        /// other type, a loaded certificate package and a checked token are also required.
        /// </summary>
        private bool CanSaveProtocol()
        {
            return CheckList != null
                   && CheckList.SystemDateTimeChecked == true
                   && CheckList.TestScanCompleted == true
                   && (EncryptionType == EncryptionType.None || CheckList.CertificatePackageLoaded == true)
                   && (EncryptionType == EncryptionType.None || CheckList.TokenChecked == true);
        }

        private async void SaveProtocol()
        {
            try
            {
                string driver = null;
                // driver is read right after ShowDialog returns, which relies on the dialog being
                // modal with the callback already run. Cancel or any non-OK result leaves driver
                // null.
                _dialogService.ShowDialog("SelectDriverView", null, r =>
                {
                    driver = r.Result == ButtonResult.OK
                        ? r.Parameters.GetValue<string>("driver")
                        : null;
                });

                // An empty or missing driver aborts without showing the busy indicator.
                if (string.IsNullOrEmpty(driver))
                { 
                    return;
                }

                SetIsBusy("Формирование протокола технической готовности...");

                // The report is built first, and the protocol is marked saved only after the build
                // succeeds. A failure in either call reaches the catch, which clears the busy
                // state before reporting.
                var protocolFileName = await _reportService.BuildActReport(_examInfo.Station, _examInfo.CurrentExam, driver);
                CheckList = await RequirementsService.SetProtocolSaved(_examInfo.CurrentExam, true);
                ReleaseIsBusy();
                // Runs after ReleaseIsBusy so the result dialog is not hidden behind the busy
                // overlay.
                ShowProtocol(protocolFileName);
            }
            catch (Exception e)
            {
                ReleaseIsBusy();
                ShowError(e);
            }
        }

        private void ShowProtocol(string protocolFileName)
        {
            // The first two buttons carry a command with the protocol path as argument; the plain
            // OK button has none. CustomDialogCallback runs whichever command the chosen button
            // holds.
            var buttons = new System.Collections.Generic.List<ButtonInfo>
            {
                new ButtonInfo
                {
                    Text = "Открыть папку", ButtonResult = ButtonResult.OK, Command = new RelayCommand<object>(OpenProtocolFolder), CommandArgs = protocolFileName
                },
                new ButtonInfo
                {
                    Text = "Открыть протокол", ButtonResult = ButtonResult.OK, Command = new RelayCommand<object>(OpenProtocol), CommandArgs = protocolFileName
                },
                new ButtonInfo
                {
                    Text = "ОК", ButtonResult = ButtonResult.OK
                }
            };
            var parameters = new DialogParameters
            {
                {"caption", "Протокол технической готовности" },
                {"message", Resouce.ProtocolSavedText },
                {"image", MessageBoxImage.Asterisk },
                {"buttons", buttons }
            };
            _dialogService.ShowDialog("CustomDialogView", parameters, CustomDialogCallback);
        }

        private void CustomDialogCallback(IDialogResult r)
        {
            var button = r.Parameters.GetValue<ButtonInfo>("button");
            // A dialog closed without a button, or with a command-less button, does nothing.
            button?.Command?.Execute(button.CommandArgs);
        }

        private void OpenProtocolFolder(object fileName)
        {
            // The /select switch opens the containing folder with the protocol file highlighted.
            Process.Start("explorer.exe", "/select, " + fileName);
        }
        private void OpenProtocol(object fileName)
        {
            Process.Start($"{fileName}");
        }

        private bool CanTestScan()
        {
            // Example: a scanner is selected but calibration is not done. The test scan is allowed
            // for a non-Recogniton provider and blocked for Recogniton.
            return CheckList?.ScannerSelected == true &&
                (_scanManager?.ProviderType != ScanProviderType.Recogniton
                || CheckList?.ScannerCalibrationCompleted == true);
        }

        private void TestScan()
        {
            // Hands control to the separate test scan step; its outcome comes back through the
            // checklist.
            MoveTo(nameof(TestScanView));
        }

        private bool CanCalibrateScanner()
        {
            // Calibration applies only to the Recogniton provider and only while the checklist's
            // scanner is in the currently detected Scanners list.
            return _scanManager?.ProviderType == ScanProviderType.Recogniton
                && CheckList != null
                && Scanners.Contains(CheckList.ScannerName);
        }

        private async void CalibrateScanner()
        {
            try
            {
                SetIsBusy("Калибровка сканера...");

                // The calibration scan targets the exam's test auditory, so it needs the current
                // exam and station from the base step.
                var auditory = await ExamService.GetAuditoryAsync(ExamInfo.CurrentExam.Id, AuditoryCodes.Test);
                var scannerProfileName = _scanManager.GetScannerProfileName(CheckList.ScannerName, ExamInfo.CurrentExam, auditory);
                _scanManager.StartTestScan(ExamInfo.Station, ExamInfo.CurrentExam, auditory, CheckList.ScannerName, scannerProfileName, false);

                // Calibration is recorded as done only when StartTestScan returns without
                // throwing.
                await RequirementsService.SetScannerCalibrationState(ExamInfo.CurrentExam, true);

                ReleaseIsBusy();
            }
            catch (Exception e)
            {
                ReleaseIsBusy();
                // CalibrationSheetNotCompletedException is not shown as an error, but calibration
                // is still recorded as failed below.
                if (!(e is CalibrationSheetNotCompletedException))
                {
                    ShowError(e.Message, "Ошибка калибровки сканера");
                }

                await RequirementsService.SetScannerCalibrationState(ExamInfo.CurrentExam, false);
            }

            // Runs after both success and failure. The test scan is reset on every calibration
            // attempt, so a previous test result must be repeated, and CheckList takes the reset
            // checklist.
            SetIsBusy("Сброс тестового сканирования...");
            try
            {
                var checkList = await RequirementsService.ResetTestScan(ExamInfo.CurrentExam);
                CheckList = checkList;
            }
            catch (Exception e)
            {
                ShowError(e);
            }
            ReleaseIsBusy();
        }

        private bool CanSetScanner(string scanner)
        {
            return CanSet();
        }

        private async void SetScanner(string scanner)
        {
            // An empty selection is ignored before the busy indicator appears.
            if (string.IsNullOrEmpty(scanner))
            {
                return;
            }

            SetIsBusy("Выбор сканера...");
            try
            {
                CheckList = await RequirementsService.SetScanner(_examInfo.CurrentExam, scanner);
            }
            catch (Exception e)
            {
                ShowError(e);
            }
            ReleaseIsBusy();
        }

        private bool CanSet()
        {
            return CheckList != null;
        }

        private bool CanSetDateTimeChecked(bool? isChecked)
        {
            return CanSet();
        }

        private async void SetDateTimeChecked(bool? isChecked)
        {
            // Both null and false are stored as not checked.
            CheckList = await RequirementsService.SetDateTimeChecked(_examInfo.CurrentExam, isChecked == true);
        }

        private bool CanCheckToken()
        {
            return CheckList != null;
        }

        private async void CheckToken()
        {
            var handle = GetHandle();
            // The login form is shown over the window from GetHandle. Only a Success state counts
            // as logged in.
            var isLogged = _logInFormService.ShowDialog(false, handle, true).State == Kim.Crypto.Interfaces.Entities.CheckTokenState.Success;
            System.Security.Cryptography.X509Certificates.X509Certificate2 cert = null;
            if (isLogged)
            {
                cert = _cryptoService.GetCertificate();
            }
            // On a failed login cert stays null and is still sent, so the service records the
            // token state from whatever it receives.
            CheckList = await RequirementsService.SetTokenValidated(_examInfo.CurrentExam, cert);
        }

        private bool CanViewCertPackage()
        {
            // Besides requiring encryption, a station must be known, since the package belongs to
            // the station.
            return EncryptionType != EncryptionType.None && _examInfo.Station != null;
        }

        private void ViewCertPackage()
        {
            // Repeats the encryption guard so a direct Execute without CanExecute still does
            // nothing when encryption is off.
            if (EncryptionType == EncryptionType.None)
            {
                return;
            }
            _dialogService.ShowDialog("CertPackageView", null, ViewCertPackageCallback);
        }

        private async void ViewCertPackageCallback(IDialogResult r)
        {
            // Reloads the whole checklist whatever the dialog result, so the package-loaded flag
            // reflects what happened inside the dialog.
            CheckList = await RequirementsService.LoadCheckList(_examInfo.CurrentExam);
        }

        protected override bool CanMoveNext()
        {
            // Advancing past this step requires the protocol to be saved.
            return CheckList?.ProtocolSaved == true;
        }

        protected override async void StepLoaded()
        {
            base.StepLoaded();
            EncryptionType = _configurationService.EncryptionType;

            // Started before the try block so the clock keeps updating even if loading fails.
            StartTimer();
            try
            {
                SetIsBusy("Загрузка данных...");

                // Detected scanners are loaded before the checklist because the checklist's stored
                // scanner is validated against this list.
                Scanners = new ObservableCollection<string>(_scanManager.GetScanners());

                var checkList = await RequirementsService.LoadCheckList(_examInfo.CurrentExam);
                // A stored scanner that is no longer detected is cleared through ResetScanner.
                // Example: the checklist names a device that was unplugged, so the checklist
                // returns with that scanner reset.
                if (!string.IsNullOrEmpty(checkList.ScannerName) && !Scanners.Contains(checkList.ScannerName))
                {
                    checkList = await RequirementsService.ResetScanner(_examInfo.CurrentExam);
                }

                if (!string.IsNullOrEmpty(checkList.ScannerName))
                {
                    var scannerProfileName = _scanManager.GetScannerProfileName(checkList.ScannerName, _examInfo.CurrentExam, null);
                    try
                    {
                        // Checks that the stored scanner and its profile are ready. The profile is
                        // resolved without an auditory here, unlike during calibration.
                        _scanManager.CheckReadyForScan(checkList.ScannerName, scannerProfileName);
                    }
                    catch (Exception)
                    {
                        // Any readiness failure discards the stored calibration, so a Recogniton
                        // scanner must be calibrated again before the test scan is allowed.
                        checkList = await RequirementsService.ResetScannerCalibrationState(_examInfo.CurrentExam);
                    }
                }

                // CheckList is assigned only after all checks, so every command predicate except
                // the folder commands stays false while loading.
                CheckList = checkList;
                ReleaseIsBusy();
            }
            catch (Exception e)
            {
                ReleaseIsBusy();
                ShowError(e);
            }
        }

        private void StartTimer()
        {
            _timer.Start();
        }

        private void timer_Tick(object sender, EventArgs e)
        {
            CurrentDateTime = DateTime.Now;
        }


        /// <summary>
        /// When arriving from SelectExamView and the stored checklist already shows the protocol
        /// saved, the step stops its timer and advances at once. In every other case, including a
        /// missing previousStep parameter, nothing happens.
        /// </summary>
        public async void OnNavigatedTo(NavigationContext navigationContext)
        {
            string prevStep = "";
            if (navigationContext.Parameters.TryGetValue("previousStep", out prevStep))
            {
                var checkList = await RequirementsService.LoadCheckList(_examInfo.CurrentExam);

                if (prevStep == typeof(SelectExamView).Name
                    && checkList.ProtocolSaved == true)
                {
                    _timer?.Stop();
                    MoveNext();
                }
                
            }
        }

        /// <summary>
        /// Returning true lets Prism reuse this instance on every navigation to the view.
        /// </summary>
        public bool IsNavigationTarget(NavigationContext navigationContext)
        {
            return true;
        }

        public void OnNavigatedFrom(NavigationContext navigationContext)
        {
        }
    }
}

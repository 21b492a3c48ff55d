/*
 * Drives the wizard step that prints Dbo2 blanks. It prints test blanks, prints blanks from the
 * loaded key, marks printed sessions or numbers as rejected or successful, and exports an act to a
 * drive the operator picks. StepLoaded resets the step and reads the key, free counts, statistics
 * and saved printer from the services. The key service's OnKeyLoaded and OnError events update the
 * same bound properties whenever a key load finishes. A print from the key reserves numbers,
 * builds a PDF and sends it to the printer. On success the numbers are marked printed, counts and
 * statistics are reloaded, and a result dialog lets the operator set their final status.
 */
using Kim.Common.Infrastructure.Enums.Common;
using Kim.Crypto.Interfaces.Entities;
using Kim.Crypto.UI;
using Kim.Extension;
using Kim.ValidationMessage.Enums;
using Prism.Regions;
using Prism.Services.Dialogs;
using Scanner.Engine.Core;
using Scanner.Engine.Dto;
using Scanner.Engine.Interfaces;
using Scanner.Engine.Services;
using Scanner.UI.Base;
using Scanner.UI.Core;
using Scanner.UI.Wizard;
using Scanner.WpfUtils.Resources;
using System;
using System.Diagnostics;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using WpfUtils.Helpers;

namespace Scanner.UI.Dialogs.ViewModels
{
    /// <summary>
    /// Bound properties read and write through the base class's GetValue and SetValue, so changes
    /// made in service callbacks reach the view the same way as changes made in commands.
    /// </summary>
    public class PrintDboViewModel : StepBaseViewModel
    {
        private readonly ICreateDboService _createDboService;
        /// <summary>
        /// Holds the key, number and status operations used by almost every command; its events are
        /// subscribed once in the constructor.
        /// </summary>
        private readonly Dbo2KeyService _dbo2KeyService;
        private readonly IPrintService _printService;
        private readonly IReportService _reportService;
        private readonly IDialogService _dialogService;
        private readonly LogInFormService _logInFormService;
        /// <summary>
        /// Persists the chosen printer: StepLoaded reads it, and every set of SelectedPrinter
        /// writes it back.
        /// </summary>
        private readonly Dbo2SelectedPrinterService _selectedPrinterService;

        public HeaderView Resource { get; private set; }

        public override string StepName { get; }

        public override StepType StepType { get; }

        public override string Title => "Печать дополнительных бланков ответов №2";

        public override string Description { get; }

        public override ExamState CurrentState { get; }

        public ICommand PrintDbo2Command { get; }

        public ICommand UploadActCommand { get; }

        public ICommand LoadKeyDbo2Command { get; }

        public ICommand PrintDbo2FromKeyCommand { get; }

        public ICommand RejectPrintCommand { get; }

        public ICommand SuccessPrintCommand { get; }

        public ICommand RefreshTokenCommand { get; }

        public PrintDboViewModel(ExamInfo examInfo,
                                 ICreateDboService createDboService,
                                 Dbo2KeyService dbo2KeyService,
                                 IPrintService printService,
                                 IReportService reportService,
                                 IDialogService dialogService,
                                 LogInFormService logInFormService,
                                 Dbo2SelectedPrinterService selectedPrinterService,
                                 ExportView accessView,
                                 HeaderView resource)
        {
            _createDboService = createDboService;
            _dbo2KeyService = dbo2KeyService;
            _printService = printService;
            _reportService = reportService;
            _dialogService = dialogService;
            _logInFormService = logInFormService;
            _selectedPrinterService = selectedPrinterService;
            AccessToken = accessView;

            Resource = resource;

            ExamInfo = examInfo;

            // The bool? parameter picks the blank kind: only true means Translated, while null and
            // false mean Default. The test print needs only a printer, not a key, a token check or
            // a count.
            PrintDbo2Command = new RelayCommand<bool?>(PrintTest,
                (s) => !string.IsNullOrEmpty(SelectedPrinter));
            UploadActCommand = new RelayCommand(UploadAct,
                () => !string.IsNullOrEmpty(SelectedPrinter));
            LoadKeyDbo2Command = new RelayCommand(LoadKey);
            // Printing from the key is gated by CanPrintFromKey, which also needs an OK token
            // check, free numbers, a positive count and a loaded key.
            PrintDbo2FromKeyCommand = new RelayCommand<bool?>(Print, CanPrintFromKey);
            RejectPrintCommand = new RelayCommand<Guid>(Reject);
            SuccessPrintCommand = new RelayCommand<Guid>(Success);
            RefreshTokenCommand = new RelayCommand(RefreshToken);
            // These handlers run whenever the service finishes or fails a load, including loads
            // started by LoadKey, whose own call does not return the key.
            _dbo2KeyService.OnKeyLoaded += _dbo2KeyService_OnKeyLoaded;
            _dbo2KeyService.OnError += _dbo2KeyService_OnError;
        }

        /// <summary>
        /// Answers whether the loaded key still has at least PrintCount numbers of the requested
        /// kind. Only a single-entry numbers array counts; any other length means no. Only true
        /// selects the Chinese pool, so null and false both check the standard pool, the pool
        /// Print takes them from. A null
        /// PrintCount makes the lifted comparison false, e.g. 5 &gt;= null is false, while 5 &gt;=
        /// 3 is true.
        /// </summary>
        private bool HasFreeNumbers(bool? IsChineFromKey)
        {
            if (Dbo2NumbersInfo.Length != 1)
            {
                return false;
            }
            if (IsChineFromKey != true)
            {
                return Dbo2NumbersInfo[0].AvalibleStandart >= PrintCount;
            }
            return Dbo2NumbersInfo[0].AvalibleChine >= PrintCount;
        }

        private void RefreshToken()
        {
            // The window handle is passed to the login dialog as its owner.
            var hwnd = GetHandle();
            var tokenResult = _logInFormService.ShowDialog(false, hwnd, true);

            // This is the only place that can make the token check OK. StepLoaded resets it to
            // Warning, so after each load the operator must refresh the token before printing from
            // the key is enabled.
            TokenCheckResult = tokenResult.State != CheckTokenState.OK ? new CheckItem()
            {
                Result = CheckRuleResult.Warning,
                Message = AccessToken.NeedRefreshTokenMsg
            }
            : new CheckItem()
            {
                Result = CheckRuleResult.OK,
                Message = AccessToken.TokenChecked
            };
        }

        public CheckItem TokenCheckResult
        {
            get => GetValue(() => TokenCheckResult);
            set => SetValue(() => TokenCheckResult, value);
        }

        private void _dbo2KeyService_OnError(Dbo2KeyLoadStatus status, string fileName)
        {
            // The error text comes from the status enum's description, and the failing file name
            // is kept so both can be shown.
            ErrorLoadMessage = status.GetDescription();
            ErrorLoadFile = fileName;

            KeyFile = null;
            IsStandartWaveType = null;
            // The numbers are replaced by a single default entry rather than null, so
            // HasFreeNumbers still finds the one-element array it indexes.
            Dbo2NumbersInfo = new Dbo2NumbersInfo[] { new Dbo2NumbersInfo() };
        }

        /// <summary>
        /// Runs when the key service reports a loaded key. A successful load clears any earlier
        /// load error, and the free counts are then fetched again through LoadNumbersInfo, as
        /// StepLoaded and a finished print do.
        /// </summary>
        private async void _dbo2KeyService_OnKeyLoaded(Dbo2KeyInfo key)
        {
            // Null-conditional access lets a null key clear KeyFile and the wave type instead of
            // throwing.
            KeyFile = key?.FileName;
            IsStandartWaveType = key?.IsStandartWaveType;
            KeyInfo = key;
            ErrorLoadMessage = null;
            ErrorLoadFile = null;

            await LoadNumbersInfo();
        }

        /// <summary>
        /// A null or empty result is kept as the one-element placeholder HasFreeNumbers expects.
        /// </summary>
        private async Task LoadNumbersInfo()
        {
            var numbersInfo = await _dbo2KeyService.GetNumbersInfo();
            Dbo2NumbersInfo = numbersInfo == null || numbersInfo.Length == 0
                ? new Dbo2NumbersInfo[] { new Dbo2NumbersInfo() }
                : numbersInfo;
        }

        public ExportView AccessToken { get; set; }

        public override bool IsNextButtonVisible { get; set; }
        public override bool IsBackButtonVisible { get; set; }

        /// <summary>
        /// Runs each time the step is shown. It first resets the token check to Warning, clears
        /// load errors and PrintCount, and rereads the printers. It then fetches the key, free
        /// counts, statistics and saved printer in that order.
        /// </summary>
        protected override async void StepLoaded()
        {
            SetControlButtons();
            TokenCheckResult = new CheckItem()
            {
                Result = CheckRuleResult.Warning,
                Message = AccessToken.NeedRefreshTokenMsg
            };
            Printers = _printService.GetPrinterList();
            ErrorLoadFile = null;
            ErrorLoadMessage = null;
            PrintCount = null;
            var key = await _dbo2KeyService.GetKey();
            KeyFile = key?.FileName;
            IsStandartWaveType = key?.IsStandartWaveType;
            KeyInfo = key;
            await LoadNumbersInfo();
            PrintStatistic = await _dbo2KeyService.GetPrintStatistic();

            // Assigning through the setter also calls SavePrinter, so the value just read is
            // written back.
            SelectedPrinter = await _selectedPrinterService.GetPrinter();
        }

        public PrintStatistic[] PrintStatistic
        {
            get => GetValue(() => PrintStatistic);
            set => SetValue(() => PrintStatistic, value);
        }

        public Dbo2NumbersInfo[] Dbo2NumbersInfo
        {
            get => GetValue(() => Dbo2NumbersInfo);
            set => SetValue(() => Dbo2NumbersInfo, value);
        }

        /// <summary>
        /// A test blank takes no numbers from the key and ignores PrintCount. The callback reacts
        /// only to a false result.
        /// </summary>
        private void PrintTest(bool? printType)
        {
            _createDboService.SetStationInfo(ExamInfo.Station);
            byte[] bytes = _createDboService.CreateTestDbo2(printType == true ? BlankKind.Translated : BlankKind.Default);
            _printService.PrintPdf(SelectedPrinter, bytes, "Тестовый ДБО2", res =>
            {
                if (res == false)
                {
                    ReleaseIsBusy();
                    MessageBox.Show("Ошибка в процессе печати", "Внимание", MessageBoxButton.OK, MessageBoxImage.Error);
                }
            });
        }

        private async void Reject(Guid sessionId)
        {
            // Only a Yes answer changes anything. The whole session is marked rejected, and the
            // statistics are then reloaded so the table shows the new status.
            if (MessageBox.Show("Экземпляры ДБО№2 будут отнесены в брак и изменят статус на «Забраковано», отменить изменения будет невозможно.\r\nПродолжить?",
                "Внимание",
                MessageBoxButton.YesNo,
                MessageBoxImage.Question) == MessageBoxResult.Yes)
            {
                await _dbo2KeyService.SetStatusReject(sessionId);
                PrintStatistic = await _dbo2KeyService.GetPrintStatistic();
            }
        }

        private async void Success(Guid sessionId)
        {
            // Mirrors Reject, but marks the session as successfully printed.
            if (MessageBox.Show("Экземпляры ДБО№2 будут отнесены в успешно напечатанные и изменят статус на «Успешно напечатано».\r\nПродолжить?",
                "Внимание",
                MessageBoxButton.YesNo,
                MessageBoxImage.Question) == MessageBoxResult.Yes)
            {
                await _dbo2KeyService.SetStatusSuccess(sessionId);
                PrintStatistic = await _dbo2KeyService.GetPrintStatistic();
            }
        }

        private async void Print(bool? printType)
        {
            // The busy indicator is set before any work. If reserving numbers or building the PDF
            // throws, the catch below releases it and shows the error.
            SetIsBusy("Печать ДБО№2...");
            try
            {
                // Uses the same mapping as HasFreeNumbers: for example null gives Default, the
                // pool whose standard count the can-execute check tested.
                await Print(printType == true ? BlankKind.Translated : BlankKind.Default);
            }
            catch (Exception e)
            {
                ReleaseIsBusy();
                ShowError(e);
            }
        }

        private async Task Print(BlankKind blankKind)
        {
            _createDboService.SetStationInfo(ExamInfo.Station);

            // PrintCount.Value holds when the command runs, because CanPrintFromKey requires
            // PrintCount > 0, which is false for null. An empty result means the requested pool
            // has no numbers left.
            var nums = await _dbo2KeyService.GetNumbersForPrint(blankKind, PrintCount.Value);
            if (nums.Length == 0)
            {
                NoPrintMessage(blankKind);
                ReleaseIsBusy();
                return;
            }

            // The second argument is the negation of the key's wave type, so a standard-wave key
            // passes false.
            byte[] bytes = await _createDboService.CreateDbo2(blankKind,
                !IsStandartWaveType.Value,
                nums
                );
            // On success the numbers are marked printed first. Statistics and counts are then
            // reloaded so HasFreeNumbers sees the smaller pool. Busy is released before the report
            // dialog opens, and that dialog's callback sets the final status.
            _printService.PrintPdf(SelectedPrinter, bytes, "Печать ДБО2", async (res) =>
            {
                if (res)
                {
                    await OnPrinted(nums);

                    PrintStatistic = await _dbo2KeyService.GetPrintStatistic();
                    await LoadNumbersInfo();

                    ReleaseIsBusy();

                    ShowPrintReport(nums, blankKind);
                }
                else
                {
                    ReleaseIsBusy();
                    MessageBox.Show("Ошибка в процессе печати", "Внимание", MessageBoxButton.OK, MessageBoxImage.Error);

                }
            });
        }

        /// <summary>
        /// Default shows the standard-pool message; any other kind, such as Translated, shows the
        /// Chinese-language message.
        /// </summary>
        private void NoPrintMessage(BlankKind blankKind)
        {
            if (blankKind == BlankKind.Default)
            {
                MessageBox.Show("В загруженном ключе для ДБО№2 не осталось стандартных ДБО№2, доступных для печати. Запросите и загрузите новый ключ для ДБО№2",
                    "Внимание!",
                    MessageBoxButton.OK,
                    MessageBoxImage.Warning);
            }
            else
            {
                MessageBox.Show("В загруженном ключе для ДБО№2 не осталось ДБО№2 по китайскому языку, доступных для печати. Запросите и загрузите новый ключ для ДБО№2 по китайскому языку.",
                    "Внимание!",
                    MessageBoxButton.OK,
                    MessageBoxImage.Warning);
            }
        }

        private async Task OnPrinted(string[] nums)
        {
            await _dbo2KeyService.SetNumbersPrinted(nums);
        }

        private async void LoadKey()
        {
            // If a key is already present the operator must confirm, because loading a new key
            // makes the earlier reserved numbers unavailable. Answering No keeps the current key.
            var loaded = await _dbo2KeyService.HasKey();

            if (loaded)
            {
                if (MessageBox.Show("Не все выделенные номера ДБО№2 были напечатаны. В случае загрузки нового файла ключа для ДБО№2 ранее выделенные номера будут недоступны для печати.\r\nУдалить ранее загруженный ключ для ДБО№2?",
                    "Внимание",
                    MessageBoxButton.YesNo,
                    MessageBoxImage.Question) == MessageBoxResult.Yes)
                {
                    await _dbo2KeyService.LoadKey();
                }
            }
            else
            {
                await _dbo2KeyService.LoadKey();
            }
        }

        private async void UploadAct()
        {
            // Cancelling the drive dialog returns before the busy indicator is set. Once the act
            // is generated, the finally block releases busy on both success and error, after
            // ShowProtocol returns.
            var driveName = SelectDriver();
            if (string.IsNullOrEmpty(driveName)) { return; }
            try
            {
                SetIsBusy("Формирование акта...");
                var fileName = await _reportService.GenerateDbo2Act(ExamInfo.Station, driveName);

                ShowProtocol(fileName);
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
            finally
            {
                ReleaseIsBusy();
            }
        }

        private string SelectDriver()
        {
            var driver = string.Empty;
            // Prism's ShowDialog is modal, so the callback has set driver before the return. Any
            // result other than OK leaves it empty, which makes UploadAct stop.
            _dialogService.ShowDialog("SelectDriverView", null, r =>
            {
                if (r.Result == ButtonResult.OK)
                {
                    driver = r.Parameters.GetValue<string>("driver");
                }
            });

            return driver;
        }

        /// <summary>
        /// Null after StepLoaded, so printing from the key stays disabled until the operator enters
        /// a count.
        /// </summary>
        public int? PrintCount
        {
            get => GetValue(() => PrintCount);
            set => SetValue(() => PrintCount, value);
        }

        public Dbo2KeyInfo KeyInfo
        {
            get => GetValue(() => KeyInfo);
            set => SetValue(() => KeyInfo, value);
        }

        public string ErrorLoadFile
        {
            get => GetValue(() => ErrorLoadFile);
            set => SetValue(() => ErrorLoadFile, value);
        }
        public string ErrorLoadMessage
        {
            get => GetValue(() => ErrorLoadMessage);
            set => SetValue(() => ErrorLoadMessage, value);
        }
        public string[] Printers
        {
            get => GetValue(() => Printers);
            set => SetValue(() => Printers, value);
        }

        public string KeyFile
        {
            get => GetValue(() => KeyFile);
            set => SetValue(() => KeyFile, value);
        }

        public bool? IsStandartWaveType
        {
            get => GetValue(() => IsStandartWaveType);
            set => SetValue(() => IsStandartWaveType, value);
        }

        public string SelectedPrinter
        {
            get => GetValue(() => SelectedPrinter);
            // Every assignment also persists the printer, including the one made by StepLoaded.
            set
            {
                SetValue(() => SelectedPrinter, value);
                SavePrinter(value);
            }
        }

        private async void SavePrinter(string printerName)
        {
            // Fire-and-forget: the setter does not wait for the save to finish.
            await _selectedPrinterService.SetPrinter(printerName);
        }

        private void ShowProtocol(string protocolFileName)
        {
            // Both buttons return OK. They differ only by the Command that CustomDialogCallback
            // runs from the clicked ButtonInfo.
            var buttons = new System.Collections.Generic.List<ButtonInfo>
            {
                new ButtonInfo
                {
                    Text = "Открыть папку",
                    ButtonResult = ButtonResult.OK,
                    Command = new RelayCommand<object>(OpenProtocolFolder),
                    CommandArgs = protocolFileName,
                },
                new ButtonInfo
                {
                    Text = "ОК",
                    ButtonResult = ButtonResult.OK,
                },
            };

            var parameters = new DialogParameters
                {
                    { "caption", "Акт для печати ДБО№2" },
                    { "message", $"Акт для печати ДБО№2 успешно сохранен на флеш-накопитель." },
                    { "image", MessageBoxImage.Asterisk },
                    { "buttons", buttons },
                };

            _dialogService.ShowDialog("CustomDialogView", parameters, CustomDialogCallback);
        }

        private void OpenProtocolFolder(object fileName)
        {
            // Explorer's /select switch opens the containing folder with the act file highlighted.
            Process.Start("explorer.exe", $"/select, {fileName}");
        }

        private void CustomDialogCallback(IDialogResult r)
        {
            var buttonInfo = r.Parameters.GetValue<ButtonInfo>("button");
            // The plain OK button has no Command, so the null-conditional calls do nothing for it.
            buttonInfo?.Command?.Execute(buttonInfo.CommandArgs);
        }

        private void ShowPrintReport(string[] numbers, BlankKind blankKind)
        {
            var parameters = new DialogParameters();
            parameters.Add("numbers", numbers);
            parameters.Add("blankKind", blankKind);
            // .Value is reached only after a successful key print, when the wave type was already
            // read for CreateDbo2.
            parameters.Add("IsStandartWaveType", IsStandartWaveType.Value);

            _dialogService.ShowDialog("PrintResultView", parameters, async (result) =>
            {
                // OK marks the printed numbers successful and Cancel marks them rejected. Any
                // other result leaves their status unchanged, but the statistics are reloaded in
                // every case.
                if (result.Result == ButtonResult.OK)
                {
                    //успешно
                    await _dbo2KeyService.SetNumbersStatusSuccess(numbers);
                }

                if (result.Result == ButtonResult.Cancel)
                {
                    //брак
                    await _dbo2KeyService.SetNumbersStatusReject(numbers);
                }

                var statistic = await _dbo2KeyService.GetPrintStatistic();
                PrintStatistic = statistic;
            });
        }

        private bool CanPrintFromKey(bool? printType)
        {
            // For example, with a printer selected, an OK token, 10 standard numbers free,
            // PrintCount 3 and a loaded key, the result is true. PrintCount 12 or null makes it
            // false.
            return !string.IsNullOrEmpty(SelectedPrinter)
                && TokenCheckResult?.Result == CheckRuleResult.OK
                && HasFreeNumbers(printType) && PrintCount > 0
                && KeyInfo != null;
        }
    }
}

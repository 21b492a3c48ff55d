/*
 * Runs the wizard step where the operator loads an access key file, confirms a token when
 * encryption is on, and loads print journal files for the current exam. Each command opens a file
 * dialog or login form and calls a service. It maps the outcome into CheckItem rows bound to the
 * view, then calls LoadData to re-read the stored key-and-journals state from ExamService. That
 * state, together with EncryptionType from configuration, enables the commands and CanMoveNext in
 * a fixed order: key first, then the token check when encryption is on, then journals.
 * EncryptionType is only assigned in StepLoaded, so until that runs every check sees the enum's
 * default value.
 */
using AutoMapper;
using Kim.Common.Configurations;
using Kim.Crypto.Interfaces;
using Kim.Crypto.UI;
using Kim.ValidationMessage.Enums;
using Loyc.Collections;
using Microsoft.WindowsAPICodePack.Dialogs;
using PDTService.Service;
using Scanner.Engine.Core;
using Scanner.Engine.Dto;
using Scanner.Engine.Interfaces;
using Scanner.UI.Base;
using Scanner.UI.Core;
using Scanner.UI.Dialogs;
using Scanner.WpfUtils.Resources;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using WpfUtils.Helpers;

namespace Scanner.UI.Wizard.ViewModels
{
    public class LoadKeyAndJournalsViewModel : StepBaseViewModel
    {
        /// <summary>
        /// Filled from ExamService.GetTokenAsync each time StepLoaded runs.
        /// </summary>
        private Token _token;
        private readonly ISymmetricKeyService _symmetricKeyService;
        private readonly IJournalService _journalService;
        private readonly ICryptoService _cryptoService;
        private readonly IConfigurationService _configurationService;
        private readonly LogInFormService _logInFormService;
        private readonly IMapper _mapper;
        /// <summary>
        /// Тексты
        /// </summary>
        public LoadKeyAndJournalsView Resource { get; }

        /// <summary>
        /// Заголовок шага
        /// </summary>
        public override string Title => "Загрузка ключа и журналов";
        /// <summary>
        /// Описание шага
        /// </summary>
        public override string Description { get; }
        /// <summary>
        /// Текущее состояние
        /// </summary>
        public override ExamState CurrentState => ExamState.Configuration;

        public override string StepName => nameof(LoadKeyAndJournalsView);
        public override StepType StepType => StepType.Tech;

        /// <summary>
        /// Команда "Загрузить ключ"
        /// </summary>
        public ICommand LoadAccessKeyCommand { get; set; }
        /// <summary>
        /// Команда "Загрузить ключ по паролю"
        /// </summary>
        public ICommand LoadAccessKeyByPasswordCommand { get; set; }
        /// <summary>
        /// Команда "Загрузить журналы"
        /// </summary>
        public ICommand LoadPrintJournalsCommand { get; set; }
        /// <summary>
        /// Команда "Проверить токен"
        /// </summary>
        public ICommand CheckTokenCommand { get; set; }
        /// <summary>
        /// Copied from configuration in StepLoaded. When it is None, the token step drops out:
        /// CanCheckToken returns false, CanLoadJournals returns true, CanMoveNext needs only the
        /// key, and SetTokenResult leaves TokenCheckResult untouched.
        /// </summary>
        public EncryptionType EncryptionType
        {
            get => GetValue(() => EncryptionType);
            set => SetValue(() => EncryptionType, value);
        }
        /// <summary>
        /// Collapsed when the station region's source reports IsOgePlus. Otherwise Visible, which
        /// includes the case where no exam or no region is known.
        /// </summary>
        public Visibility CanLoadKeyByPass
        {
            get => GetValue(() => CanLoadKeyByPass);
            set => SetValue(() => CanLoadKeyByPass, value);
        }
        /// <summary>
        /// Read from configuration for the station's region, falling back to region 0 when the
        /// station or its region is null.
        /// </summary>
        public bool ScanInAuditory
        {
            get => GetValue(() => ScanInAuditory);
            set => SetValue(() => ScanInAuditory, value);
        }
        /// <summary>
        /// Snapshot replaced by LoadData after every command. It starts as null, and every check
        /// reads a null state or null flags as false.
        /// </summary>
        public KeyAndJournalsState LoadKeyAndJournalsState
        {
            get => GetValue(() => LoadKeyAndJournalsState);
            set => SetValue(() => LoadKeyAndJournalsState, value);
        }
        /// <summary>
        /// Key result rows: mapped from the service result after a load, or a single OK/Error
        /// summary row built in StepLoaded.
        /// </summary>
        public ObservableCollection<CheckItem> LoadKeyResults
        {
            get => GetValue(() => LoadKeyResults);
            set
            {
                SetValue(() => LoadKeyResults, value);
                NotifyPropertyChanged(() => LoadKeyResults);
            }
        }
        /// <summary>
        /// Journal result rows: built by GenerateLoadJournalResult after a load, or a single
        /// summary row (or empty) in StepLoaded.
        /// </summary>
        public ObservableCollection<CheckItem> LoadJournalResult
        {
            get => GetValue(() => LoadJournalResult);
            set
            {
                SetValue(() => LoadJournalResult, value);
                NotifyPropertyChanged(() => LoadJournalResult);
            }
        }
        /// <summary>
        /// Single token row. It is rebuilt by SetTokenResult from the stored state, so it
        /// overwrites any row CheckToken set directly.
        /// </summary>
        public CheckItem TokenCheckResult
        {
            get => GetValue(() => TokenCheckResult);
            set
            {
                SetValue(() => TokenCheckResult, value);
                NotifyPropertyChanged(() => LoadJournalResult);
            }
        }
        public LoadKeyAndJournalsViewModel(
            ISymmetricKeyService symmetricKeyService,
            IJournalService journalService,
            ICryptoService cryptoService,
            IConfigurationService configurationService,
            LogInFormService logInFormService, 
            LoadKeyAndJournalsView resource,
            IMapper mapper)
        {
            Resource = resource;
            Description = resource.Description;
            _symmetricKeyService = symmetricKeyService;
            _journalService = journalService;
            _cryptoService = cryptoService;
            _configurationService = configurationService;
            _logInFormService = logInFormService;
            _mapper = mapper;
            // Both key loaders are enabled only once an exam is loaded, because their handlers
            // dereference ExamInfo.CurrentExam.
            LoadAccessKeyCommand = new RelayCommand(LoadAccessKey, ExamIsLoaded);
            LoadAccessKeyByPasswordCommand = new RelayCommand(LoadAccessKeyByPassword, ExamIsLoaded);
            LoadPrintJournalsCommand = new RelayCommand(LoadPrintJournals, CanLoadJournals);
            CheckTokenCommand = new RelayCommand(CheckToken, CanCheckToken);

        }
        /// <summary>
        /// Journals are not required to move on. For example, with encryption on, the key loaded
        /// and the token not checked, this returns false; with encryption None and the key loaded,
        /// it returns true; with no state yet, it returns false.
        /// </summary>
        protected override bool CanMoveNext()
        {
            if (LoadKeyAndJournalsState?.KeyLoaded ?? false)
            {
                if (EncryptionType != EncryptionType.None)
                    return LoadKeyAndJournalsState?.TokenChecked ?? false;
                return true;
            }
            return false;
        }

        private bool ExamIsLoaded()
        {
            return ExamInfo.CurrentExam != null;
        }

        /// <summary>
        /// Loads the key using the exam's subject BlankSetType instead of the station. Cancelling
        /// the dialog returns without a refresh. A service failure goes to ShowError and leaves the
        /// previous LoadKeyResults in place. LoadData still runs after the dialog is disposed, even
        /// after an error.
        /// </summary>
        private async void LoadAccessKeyByPassword()
        {
            using (var dlg = new CommonOpenFileDialog
            {
                Multiselect = false,
            })
            {
                dlg.Filters.Add(new CommonFileDialogFilter("Ключ доступа к ЭМ", "dat"));
                dlg.EnsureFileExists = true;
                // The dialog is owned by the main window and accepts a single existing .dat file.
                if (dlg.ShowDialog(Application.Current.MainWindow) != CommonFileDialogResult.Ok)
                {
                    return;
                }
                try
                {
                    var result = await _symmetricKeyService.LoadKeyByPasswordAsync(ExamInfo.CurrentExam,
                        ExamInfo.CurrentExam.Subject.BlankSetType,
                        dlg.FileName);
                    LoadKeyResults = new ObservableCollection<CheckItem>(_mapper.Map<IEnumerable<CheckItem>>(result));
                }
                catch (Exception e)
                {
                    ShowError(e);
                }
            }
            await LoadData();
        }

        /// <summary>
        /// Same flow as LoadAccessKeyByPassword, but the key service receives the station and the
        /// exam rather than the blank set type.
        /// </summary>
        private async void LoadAccessKey()
        {
            using (var dlg = new CommonOpenFileDialog
            {
                Multiselect = false,
            })
            {
                dlg.Filters.Add(new CommonFileDialogFilter("Ключ доступа к ЭМ", "dat"));
                dlg.EnsureFileExists = true;
                if (dlg.ShowDialog(Application.Current.MainWindow) != CommonFileDialogResult.Ok)
                {
                    return;
                }

                try
                {
                    var result = await _symmetricKeyService.LoadKeyAsync(ExamInfo.Station, ExamInfo.CurrentExam, dlg.FileName);
                    LoadKeyResults = new ObservableCollection<CheckItem>(_mapper.Map<IEnumerable<CheckItem>>(result));
                }
                catch (Exception e)
                {
                    ShowError(e);
                }
            }

            await LoadData();
        }
        /// <summary>
        /// The token check is offered only when encryption is on and the stored state says the key
        /// is loaded.
        /// </summary>
        private bool CanCheckToken()
        {
            if (EncryptionType != EncryptionType.None)
                return LoadKeyAndJournalsState?.KeyLoaded ?? false;
            return false;
        }
        /// <summary>
        /// Shows the login form over this window's handle and records Success as OK and any other
        /// state as Error. The outcome is persisted per exam Id before LoadData. LoadData's
        /// SetTokenResult then replaces the message-less row built here with one built from the
        /// stored TokenChecked flag.
        /// </summary>
        private async void CheckToken()
        {
            if(EncryptionType == EncryptionType.None)
                return;

            var hWnd = GetHandle();
            var result = _logInFormService.ShowDialog(false, hWnd, true);

            if (result.State == Kim.Crypto.Interfaces.Entities.CheckTokenState.Success)
            { 
                TokenCheckResult = new CheckItem()
                {
                    Result = CheckRuleResult.OK
                };
            }
            else
            {
                TokenCheckResult = new CheckItem()
                {
                    Result = CheckRuleResult.Error
                };
            }

            // Must complete before LoadData, otherwise the refreshed state would not yet include
            // the new TokenChecked value.
            await _symmetricKeyService.SetTokenCheckedAsync(ExamInfo.CurrentExam.Id, TokenCheckResult.Result == CheckRuleResult.OK);
            await LoadData();
        }
        /// <summary>
        /// With encryption on, journals wait for a stored token check. With encryption None, this
        /// is always true, even before a key is loaded.
        /// </summary>
        private bool CanLoadJournals()
        {
            if (EncryptionType != EncryptionType.None)
                return LoadKeyAndJournalsState?.TokenChecked ?? false;
            return true;
        }
        /// <summary>
        /// Unlike the key dialogs, this one allows several files and does not set EnsureFileExists.
        /// Cancelling returns before any service call. There is no try/catch here.
        /// </summary>
        private async void LoadPrintJournals()
        {
            var files = new List<string>();
            using (var dlg = new CommonOpenFileDialog
            {
                Multiselect = true,
            })
            {
                dlg.Filters.Add(new CommonFileDialogFilter("Журналы печати ЭМ", "dat"));
                if (dlg.ShowDialog(Application.Current.MainWindow) != CommonFileDialogResult.Ok)
                {
                    return;
                }
                // Paths are copied out before the dialog is disposed at the end of the using
                // block.
                files = dlg.FileNames.ToList();
            }
            
            var loadResult = await _journalService.LoadJournalAsync(ExamInfo.Station, ExamInfo.CurrentExam, files);
            GenerateLoadJournalResult(loadResult);
            await LoadData();
            // After the refresh, the current auditory is re-read from ExamService by exam Id and
            // its code, so ExamInfo holds the service's latest copy.
            if (ExamInfo.CurrentAuditory != null)
            {
                ExamInfo.CurrentAuditory = await ExamService.GetAuditoryAsync(ExamInfo.CurrentExam.Id, ExamInfo.CurrentAuditory.Code);
            }
        }
        /// <summary>
        /// Builds the journal rows. An OK result gives one row with the loaded count. Any other
        /// result gives an Error row: the short text goes to Message and the reasons go to
        /// Description. Up to two Warning rows can follow. For example, TotalFiles 5 and
        /// LoadedFiles 3 gives "not loaded: 2".
        /// </summary>
        private void GenerateLoadJournalResult(LoadPrintJoutnalsResult loadResult)
        {
            var items = new List<CheckItem>();
            if (loadResult.Result == CheckRuleResult.OK)
            {
                items.Add(new CheckItem()
                {
                    Result = loadResult.Result,
                    Message = $"Загружено {loadResult.LoadedFiles} журналов печати"
                });
            }
            else
            {
                StringBuilder sb = new StringBuilder();
                sb.AppendLine("Не все журналы были загружены.");
                sb.AppendLine($"Не загружено {loadResult.TotalFiles - loadResult.LoadedFiles} журналов печати");
                // Collects only the reasons whose flags the service set; an Error with no flags
                // still gets the two header lines.
                StringBuilder sb2 = new StringBuilder();
                {
                    sb2.AppendLine("Некоторые журналы печати ЭМ не были загружены.");
                    sb2.AppendLine("Возможные причины:");
                    if (loadResult.HasWrongFormat)
                    {
                        sb2.AppendLine("    – файл имеет неверный формат;");
                    }

                    if (loadResult.HasWrongExam)
                    {
                        sb2.AppendLine("    – журнал не соответствует экзамену (Регион/ППЭ/Дата экзамена/Предмет);");
                    }

                    if (loadResult.HasDuplicates)
                    {
                        sb2.AppendLine("    – для загрузки были выбраны несколько журналов с одной и той же станции.");
                    }
                }
                items.Add(new CheckItem()
                {
                    Result = CheckRuleResult.Error,
                    Message = sb.ToString(),
                    Description = sb2.ToString(),
                });
                // These warnings appear only in the failure branch; a successful load never lists
                // them.
                if (loadResult.ExceptKeyAuditories?.Any() ?? false)
                {
                    items.Add(new CheckItem()
                    {
                        Result = CheckRuleResult.Warning,
                        Message = $"Аудитории, отсутствующие в ключе, для которых был загружен журнал {string.Join(",", loadResult.ExceptKeyAuditories.Select(a => $"{a:0000}"))}.",
                    });
                }
                if (loadResult.NotUsedPrintStation.Any())
                {
                    items.Add(new CheckItem()
                    {
                        Result = CheckRuleResult.Warning,
                        Message = "Файлы не были загружены из-за отсутствия данных по печати:" +
                                  $"{Environment.NewLine}{string.Join(Environment.NewLine, loadResult.NotUsedPrintStation)}.",
                    });
                }
            }

            LoadJournalResult = new ObservableCollection<CheckItem>(items);
        }

        /// <summary>
        /// The order matters here. EncryptionType must be set before LoadData, because LoadData
        /// calls SetTokenResult, which reads it. The summary rows are built after LoadData because
        /// they read the refreshed state. Re-entering the step replaces any detailed results from
        /// earlier loads with these summaries.
        /// </summary>
        protected override async void StepLoaded()
        {
            base.StepLoaded();
            if (ExamIsLoaded() && ExamInfo.Station?.Region != null)
            {
                var source = RegionSourceManager.GetSourceByRegion(ExamInfo.Station.Region.Value);
                // Hides the password-based key load for regions whose source reports IsOgePlus.
                CanLoadKeyByPass = source.IsOgePlus
                    ? Visibility.Collapsed
                    : Visibility.Visible;
            }
            else
            {
                CanLoadKeyByPass = Visibility.Visible;
            }
            EncryptionType = _configurationService.EncryptionType;

            ScanInAuditory = _configurationService.ScanInAuditory(ExamInfo?.Station?.Region ?? 0);
            _token = await ExamService.GetTokenAsync();

            await LoadData();

            // Load keys load results
            if (LoadKeyAndJournalsState?.KeyLoaded ?? false)
            {
                LoadKeyResults = new ObservableCollection<CheckItem>(new List<CheckItem>()
                {
                    new CheckItem()
                    {
                        Message = "Ключ доступа к ЭМ успешно загружен.",
                        Result = CheckRuleResult.OK
                    }
                });
            }
            else
            {
                LoadKeyResults = new ObservableCollection<CheckItem>(new List<CheckItem>()
                {
                    new CheckItem()
                    {
                        Message = "Ключ доступа к ЭМ не загружен.",
                        Result = CheckRuleResult.Error
                    }
                });
            }

            // Load journals load results
            if (LoadKeyAndJournalsState?.JournalsLoaded ?? false)
            {
                // Uses the stored JournalsLoadedCount, so the count survives leaving and
                // re-entering the step.
                LoadJournalResult = new ObservableCollection<CheckItem>(new[]
                {
                    new CheckItem()
                    {
                        Result = CheckRuleResult.OK,
                        Message =
                            $"Загружено {LoadKeyAndJournalsState.JournalsLoadedCount} журналов печати."
                    }
                });
            }
            else
            {
                // An empty list rather than null, so the bound view shows no journal rows.
                LoadJournalResult = new ObservableCollection<CheckItem>();
            }

            // Called again after LoadData has already run it; the result is the same because the
            // state has not changed in between.
            SetTokenResult();
        }

        /// <summary>
        /// Builds a Warning row unless the state says both that the key is loaded and that the
        /// token is checked. A missing state counts as not loaded, so it also gives the warning.
        /// </summary>
        private void SetTokenResult()
        {
            if (EncryptionType == EncryptionType.None)
                return;

            if (!(LoadKeyAndJournalsState?.KeyLoaded ?? false) || !(LoadKeyAndJournalsState?.TokenChecked ?? false))
            {
                TokenCheckResult = new CheckItem()
                {
                    Result = CheckRuleResult.Warning,
                    Message = Resource.NeedRefreshTokenMsg,
                };
            }
            else
            {
                TokenCheckResult = new CheckItem()
                {
                    Result = CheckRuleResult.OK,
                    Message = Resource.TokenCheckedMsg,
                };
            }
        }

        /// <summary>
        /// Shows a busy message while the state is fetched for the current exam. It then re-derives
        /// the token row so the row always follows the latest stored flags.
        /// </summary>
        private async Task LoadData()
        {
            SetIsBusy("Обновление...");
            LoadKeyAndJournalsState = await ExamService.GetKeyAndJournalsStateAsync(ExamInfo.CurrentExam);
            SetTokenResult();
            ReleaseIsBusy();
        }
    }
}

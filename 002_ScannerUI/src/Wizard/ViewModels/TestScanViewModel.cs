using AutoMapper;
using Kim.ValidationMessage.Enums;
using Microsoft.WindowsAPICodePack.Dialogs;
using Prism.Regions;
using Scanner.Engine.Core;
using Scanner.Engine.Core.Auditory;
using Scanner.Engine.Core.PackageContent;
using Scanner.Engine.Core.Serializer;
using Scanner.Engine.Dto;
using Scanner.Engine.Dto.TestScans;
using Scanner.Engine.Dto.Thumbnails.Generator;
using Scanner.Engine.Extensions;
using Scanner.Engine.Interfaces;
using Scanner.Engine.Services;
using Scanner.UI.Controls.ViewModels;
using Scanner.UI.Core;
using Scanner.UI.Extensions;
using Scanner.UI.ValueConverters;
using Scanner.UI.Wizard.Views;
using Scanner.WpfUtils;
using Scanner.WpfUtils.Commands;
using Scanner.WpfUtils.Components;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using UI.Helpers;
using UI.Helpers.Thumbnails;
using WpfUtils.Helpers;

namespace Scanner.UI.Wizard.ViewModels
{
    using global::Scanner.WpfUtils;
    using global::Scanner.UI.Base;
    using global::System.Windows.Input;
    using Prism.Services.Dialogs;
    using Scanner.Engine.Dto.TestScans;
    using Kim.ValidationMessage.Enums;
    using Scanner.Engine.Core;
    using global::Scanner.Engine.Dto.Thumbnails.Generator;
    using global::System.Linq;
    using global::System.Threading.Tasks;
    using global::System.Threading;
    using global::System.Collections.Generic;
    using global::System.Windows.Controls;
    using global::System.Windows;
    using global::UI.Helpers.Thumbnails;
    using global::Scanner.Engine.Interfaces;
    using global::Prism.Commands;

    /// <summary>
    /// сканирование тестных материалов
    /// </summary>
    public class TestScanViewModel : StepBaseViewModel, INavigationAware
    {
        #region Поля

        //Менеджер сканера
        private readonly IScanManager _scanManager;

        //Менеджер окон
        private readonly IRegionManager _regionManager;

        //Сервис для работы с ращшифрованными бланками
        private readonly IScanService _scanService;

        //Сервис для работы с экспортируемой информацией
        private readonly IExportService _exportService;

        //Сервис подсчета статистики
        private readonly IStatisticService _statisticService;

        //Сервис для работы с тестовыми сканированиями
        private readonly ITestScanService _testScanService;

        //Сервис для определения необходимости провести тестовое сканирование
        private readonly ICheckRequirementsService _requirementsService;

        //кэш отсканированных бланков
        private readonly ImageCache _imageCache;

        //сервис отображения диалогов (предупреждения, инфо)
        private readonly IDialogService _dialogService;

        //сервис маппинга
        private readonly IMapper _mapper;

        //Контекст текущего окна
        private readonly SynchronizationContext _synchronizationContext;

        #endregion

        #region Переопределения
        /// <inheritdoc />
        public override string StepName => "TestScanView";

        /// <inheritdoc />
        public override StepType StepType => StepType.Tech;

        /// <inheritdoc />
        public override string Title => "Тестовое сканирование";

        /// <inheritdoc />
        public override string Description => @"Проведите тестовое сканирование тестовых комплектов бланков и машиночитаемых форм ППЭ, затем сохраните тестовый пакет с результатами для передачи в РЦОИ.";

        /// <inheritdoc />
        public override ExamState CurrentState => ExamState.TestScanCreateSecure;

        /// <inheritdoc />
        public override bool IsDirectOnly => true;

        /// <inheritdoc />
        public override bool IsBreadCrumbVisible => false;

        /// <inheritdoc />
        public override bool IsControlButtonVisible => false;

        #endregion

        #region Команды

        /// <summary>
        /// команда запускает процедуру сканирования
        /// </summary>
        public ICommand ScanCommand { get; set; }

        /// <summary>
        /// команда для сохранения тестового пакета
        /// </summary>
        public ICommand SaveCommand { get; set; }

        /// <summary>
        /// Команда для проведения тестового сканирования
        /// </summary>
        public ICommand CommitCommand { get; set; }

        /// <summary>
        /// Команда для отмены проведения тестового сканирования
        /// </summary>
        public ICommand CancelCommand { get; set; }

        /// <summary>
        /// команда открывает папку с тестовыми бланками.
        /// </summary>
        public ICommand OpenTestFormsFolderCommand { get; set; }

        /// <summary>
        /// комамнда фильтрации по выбранному в дереве ошибок пути
        /// </summary>
        public ICommand FilterCommand { get; set; }

        #endregion

        #region Публичные свойства

        /// <summary>
        /// View модель панели кнопок предпросмотра
        /// </summary>
        public PreviewButtonsViewModel PreviewButtonsViewModel { get; set; }

        /// <summary>
        /// модель для работы со списком отсканированных изображений
        /// </summary>
        public ImageListViewModel ImageListViewModel { get; set; }

        /// <summary>
        /// Список отсканированных изображений
        /// </summary>
        public List<Scan> AllImages { get; set; }

        /// <summary>
        /// Статистика по сканированию
        /// </summary>
        public TestScanStatistic ScanStatistic
        {
            get => GetValue<TestScanStatistic>(() => ScanStatistic);
            set => SetValue(() => ScanStatistic, value);
        }

        /// <summary>
        /// Текущая аудитория для сканирования
        /// </summary>
        public Auditory TestAuditory
        {
            get => GetValue<Auditory>(() => TestAuditory);
            set => SetValue(() => TestAuditory, value);
        }

        #endregion

        #region Приватные поля

        //высота и ширина контэйнера изображения
        private System.Drawing.Size _size = ScanConstants.PreviewSize;

        #endregion

        #region Конструкторы

        /// <summary>
        /// Конструктор для обозревателя
        /// </summary>
        [DesignOnly(true)]
        public TestScanViewModel()
        {
        }

        /// <summary>
        /// Конструктор
        /// </summary>
        /// <param name="scanManager">менеджер сканера</param>
        /// <param name="regionManager">менеджер окон</param>
        /// <param name="scanService">сервис для работы со сканированными бланками</param>
        /// <param name="exportService">сервис экспорта</param>
        /// <param name="statisticService">сервис подсчета статистики</param>
        /// <param name="testScanService">сервис тестового сканирования</param>
        /// <param name="requirementsService">сервис оценки требований</param>
        /// <param name="imageListViewModel">модель для работы со списком отсканированных изображений</param>
        /// <param name="previewButtonsViewModel">Панель кнопок действий</param>
        /// <param name="imageCache"></param>
        /// <param name="dialogService"></param>
        /// <param name="mapper">сервис маппинга</param>
        public TestScanViewModel(IScanManager scanManager, IRegionManager regionManager, IScanService scanService,
            IExportService exportService, IStatisticService statisticService, ITestScanService testScanService,
            ICheckRequirementsService requirementsService, ImageListViewModel imageListViewModel, PreviewButtonsViewModel previewButtonsViewModel, ImageCache imageCache, IDialogService dialogService, IMapper mapper)
        {
            // Captured on the UI thread, because ShowExistingScans posts its changes to the Images
            // collection through this context. If the instance were built on a thread without a
            // context, the value would be null and those Post calls would throw.
            _synchronizationContext = SynchronizationContext.Current;
            this.ImageListViewModel = imageListViewModel;
            // An empty collection is assigned up front so the Can* checks, Clear and the zoom
            // loops never see null before the first load.
            ImageListViewModel.Images = new ObservableCollection<ImageItemViewModel>();
            //отображаем изображения в горизонтальном порядке
            ImageListViewModel.Orientation = Orientation.Horizontal;
            ImageListViewModel.OnBlankMoved += this.BlankMoved;

            PreviewButtonsViewModel = previewButtonsViewModel;
            //скрываем кнопки не используемые в сканировании тестовых материалов
            PreviewButtonsViewModel.HideCommand(PreviewButtonsViewModel.Commands.SwitchToPreview);
            PreviewButtonsViewModel.HideCommand(PreviewButtonsViewModel.Commands.FitToHeight);
            PreviewButtonsViewModel.HideCommand(PreviewButtonsViewModel.Commands.FitToWidth);
            PreviewButtonsViewModel.HideCommand(PreviewButtonsViewModel.Commands.IgnoreNotifications);
            PreviewButtonsViewModel.HideCommand(PreviewButtonsViewModel.Commands.SetComment);
            PreviewButtonsViewModel.HideCommand(PreviewButtonsViewModel.Commands.ChangeBlankType);
            PreviewButtonsViewModel.HideCommand(PreviewButtonsViewModel.Commands.SetCurrentSubject);
            PreviewButtonsViewModel.HideCommand(PreviewButtonsViewModel.Commands.SwitchToDetail);
            PreviewButtonsViewModel.HideCommand(PreviewButtonsViewModel.Commands.Link);

            // The shared panel's commands are replaced with this step's handlers and checks.
            PreviewButtonsViewModel.SelectAllCommand = new RelayCommand(SelectAll, CanSelectAll);
            PreviewButtonsViewModel.DeleteCommand = new RelayCommand(Delete, CanDelete);
            PreviewButtonsViewModel.RotateRightCommand = new RelayCommand(RotateRight, CanRotate);
            PreviewButtonsViewModel.RotateLeftCommand = new RelayCommand(RotateLeft, CanRotate);
            previewButtonsViewModel.ZoomInCommand = new RelayCommand(ZoomIn, CanZoomIn);
            previewButtonsViewModel.ZoomOutCommand = new RelayCommand(ZoomOut, CanZoomOut);
            this._scanManager = scanManager;
            this._regionManager = regionManager;
            this._scanService = scanService;
            this._exportService = exportService;
            this._statisticService = statisticService;
            this._testScanService = testScanService;
            this._requirementsService = requirementsService;
            this._imageCache = imageCache;
            this._dialogService = dialogService;
            this._mapper = mapper;
            this.ScanCommand = new RelayCommand(StartScan, CanStartScan);
            this.SaveCommand = new RelayCommand(Save, CanSave);
            this.CommitCommand = new RelayCommand(Commit, CanCommit);
            this.CancelCommand = new RelayCommand(Cancel, CanCancel);
            this.FilterCommand = new global::WpfUtils.Helpers.RelayCommand<List<Guid>>(Filtering, CanFiltering);

            // Registered on the shared global command, so the folder can be opened through
            // OpenTestFormFolderCommand.
            GlobalCommands.OpenTestFormFolderCommand.RegisterCommand(new RelayCommand(OpenTestFormsFolder, null));

            _scanManager.GetScanners();
        }

        #endregion

        #region Обработчики событий

        /// <summary>
        /// процедура обрабатывает перемещение изображения.
        /// полагаясь на то, что коллекция AllImage содержит изображения в корректной последовательности,
        /// и одно из отображаемых изображений является первым или последним.
        /// формируется последовательность отображаемых изображений с корректным путем и именем.
        /// </summary>
        /// <param name="sender">источник события</param>
        /// <param name="e">параметры события</param>
        private async void BlankMoved(object sender, BlankMovedEventArgs e)
        {
            try
            {
                SetIsBusy("Обновление изображений...");

                //находим в списке перемещаемое изображение
                var current = AllImages.First(s => s.Id == e.Moved);
                //удаляем его из списка
                AllImages.Remove(current);

                if (e.MoveBefore.HasValue)
                {
                    //находим индекс изображения, перед которым нужно вставить перемещаемое изображение
                    int index = AllImages.FindIndex(s => s.Id == e.MoveBefore);
                    //вставляем перемещаемое изображение
                    AllImages.Insert(index, current);
                }
                else
                {
                    //находим индекс изображения, после которого нужно вставить перемещаемое изображение
                    int index = AllImages.FindIndex(s => s.Id == e.MoveAfter) + 1;
                    //вставляем перемещаемое изображение
                    AllImages.Insert(index, current);
                }

                //определяем правильную последовательность изображений
                var scans = AllImages.ChangeSequence().ToList();

                SetIsBusy("Обновление порядка изображений...");
                await ScanService.UpdateScansAsync(ExamInfo.Station, ExamInfo.CurrentExam, TestAuditory, scans);

                foreach (var image in scans)
                {
                    // Only items currently on screen are renamed. Items hidden by Filtering have
                    // no view item and are skipped.
                    var viewImage = ImageListViewModel.Images.FirstOrDefault(s => s.ScanKey == image.Id);
                    if (viewImage != null)
                    {
                        viewImage.ImageName = ScanService.GetScanName(image, ExamInfo.CurrentSubject);
                    }
                }

                ReleaseIsBusy();
            }
            catch (Exception ex)
            {
                ReleaseIsBusy();
                ShowError(ex);
            }
        }

        /// <summary>
        /// можно ли уменьшит размер отображаемого контэйнера
        /// </summary>
        /// <returns></returns>
        private bool CanZoomOut() => ImageListViewModel.Images?.Any() == true
                            && _size.Height > ScanConstants.PreviewSize.Height
                            && _size.Width > ScanConstants.PreviewSize.Width;

        /// <summary>
        /// уменьшает размер отображаемого конейнера
        /// </summary>
        private void ZoomOut()
        {
            // Every shown item gets the new size, so all previews stay the same size.
            _size = ScanService.ZoomOut(_size, ScanConstants.PreviewSize);
            foreach (var item in ImageListViewModel.Images)
            {
                item.Height = _size.Height;
                item.Width = _size.Width;
            }
        }

        /// <summary>
        /// можно ли увеличить размер отображаемого контэйнера
        /// </summary>
        /// <returns></returns>
        private bool CanZoomIn() => ImageListViewModel.Images?.Any() == true
                               && _size.Height < ScanConstants.MaxPreviewSize.Height
                               && _size.Width < ScanConstants.MaxPreviewSize.Width;

        /// <summary>
        /// увеличивает отображаемый размер контейнера
        /// </summary>
        private void ZoomIn()
        {
            _size = ScanService.ZoomIn(_size, ScanConstants.MaxPreviewSize);
            foreach (var item in ImageListViewModel.Images)
            {
                item.Height = _size.Height;
                item.Width = _size.Width;
            }
        }

        /// <summary>
        /// Открывает папку с тестовыми бланками ответов и заданий
        /// </summary>
        private void OpenTestFormsFolder()
        {
            // Opens the TestBlanks folder next to the application binaries.
            Process.Start("explorer", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestBlanks"));
        }

        /// <summary>
        /// Filtering is always enabled. A null list is handled inside Filtering.
        /// </summary>
        private bool CanFiltering(List<Guid> arg) => true;

        /// <summary>
        /// Фильтрация изображений согласно выбранной ошибке
        /// </summary>
        /// <param name="list"></param>
        private async void Filtering(List<Guid> list)
        {
            // A null list leaves the displayed images untouched. An empty list clears them and
            // shows nothing.
            if (list == null) return;

            ImageListViewModel.Images.Clear();
            try
            {
                // This is a deferred query over AllImages. It is enumerated again by Map and by
                // each First call on worker threads, so AllImages must not change until the task
                // finishes.
                var images = AllImages.Where(i => list.Contains(i.Id));

                SetIsBusy("Обработка изображений...");

                var data = await Task.Factory.StartNew(() =>
                {
                    var result = _mapper.Map<List<ImageItemViewModel>>(images);
                    Parallel.ForEach(result, item =>
                    {
                        var scan = images.First(i => i.Id == item.ScanKey);
                        item.Data = scan.Image.Data.BytesToBitmapImage(item.CurrentRotation);
                        item.ImageName = _scanService.GetScanName(scan, ExamInfo.CurrentSubject);
                        // Size.Empty is 0x0. In that case PreviewSize is used so items never get
                        // zero dimensions.
                        item.Height = _size == System.Drawing.Size.Empty ? ScanConstants.PreviewSize.Height : _size.Height;
                        item.Width = _size == System.Drawing.Size.Empty ? ScanConstants.PreviewSize.Width : _size.Width;
                    });
                    return result;
                });

                // This runs after the await on the context that invoked the command, so the
                // collection is replaced on the UI thread.
                ImageListViewModel.Images = new ObservableCollection<ImageItemViewModel>(data);
                ReleaseIsBusy();
            }
            catch (Exception ex)
            {
                ReleaseIsBusy();
                ShowError(ex);
            }
        }

        #endregion

        #region Обработчики команд

        //------------------- Команда запускающая процедуру сканирования ----------------------

        /// <summary>
        /// можно ли запустить сканирование
        /// </summary>
        /// <returns></returns>
        private bool CanStartScan() => ExamInfo.CurrentExam != null && TestAuditory != null;

        /// <summary>
        /// запуск процедуры сканирования
        /// </summary>
        private void StartScan()
        {
            // The cache filter is reset before each scan.
            _imageCache.ResetFilter();
            var selectedScanner = _scanService.GetScanner(ExamInfo.CurrentExam.Id);
            // The scanner is stored per exam. With none selected, the scan does not start and busy
            // is never set.
            if (string.IsNullOrEmpty(selectedScanner))
            {
                ShowError("Сканер не выбран!", "Ошибка");
                return;
            }

            var profileName = _scanManager.GetScannerProfileName(selectedScanner, ExamInfo.CurrentExam, TestAuditory);
            try
            {
                // Readiness is checked before busy is set. A failure here goes to the catch
                // without leaving the step busy.
                _scanManager.CheckReadyForScan(selectedScanner, profileName);
                SetIsBusy("Сканирование...");
                // This instance is passed as the event sender. ScanningCompleted and
                // ScanProcessCompleted ignore events whose sender is not a TestScanViewModel. The
                // busy state set above stays on after this call returns and is released in
                // ScanProcessCompleted.
                _scanManager.StartScan(this, ExamInfo.CurrentExam, TestAuditory, selectedScanner, profileName);
            }
            catch (Exception ex)
            {
                ReleaseIsBusy();
                ShowError(ex);
            }
        }

        //------------------- Команда удаляющая изображения ----------------------

        /// <summary>
        /// можно ли удалить выделенные изображения
        /// </summary>
        /// <returns></returns>
        private bool CanDelete() => ImageListViewModel?.SelectedItems?.OfType<ImageItemViewModel>().Any() == true;

        /// <summary>
        /// команда удаления выделенных изображений
        /// </summary>
        private async void Delete()
        {
            // Busy is set before the confirmation. Both the No answer and the completed delete
            // release it.
            SetIsBusy("Удаление изображений...");

            // Kept in a local because TestAuditory is reassigned below, while the delete and
            // reorder must use the auditory the selection came from.
            var auditory = TestAuditory;

            var selected = ImageListViewModel.SelectedItems.OfType<ImageItemViewModel>().Select(i => i.ScanKey)
                .ToList();

            if (MessageBox.Show($"Будет удалено {selected.Count} изображений.\n\rВы действительно хотите удалить выбранные изображения?", @"Удаление изображений", MessageBoxButton.YesNo,
                    MessageBoxImage.Question) != MessageBoxResult.Yes)
            {
                ReleaseIsBusy();
                return;
            }

            try
            {
                await _scanService.DeleteAsync(ExamInfo.Station, ExamInfo.CurrentExam, auditory, selected);
                // The remaining scans are reordered after the delete, then the auditory is reloaded
                // before the images are. A failure is shown, and the images are still reloaded.
                await _scanService.OrderScansAsync(ExamInfo.Station, ExamInfo.CurrentExam, auditory.Id, false);
                TestAuditory = await ExamService.GetAuditoryAsync(ExamInfo.CurrentExam.Id, auditory.Id);
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }

            // Released before Load because Load sets and releases its own busy messages.
            ReleaseIsBusy();

            await Load();
        }

        //------------------- Команда выделения всех изображений ----------------------

        /// <summary>
        /// можно ли выделить все изображения
        /// </summary>
        /// <returns></returns>
        private bool CanSelectAll() => ImageListViewModel?.Images?.Any() == true;

        /// <summary>
        /// выделяет все изображения
        /// </summary>
        private void SelectAll()
        {
            ImageListViewModel.SelectAll();
        }

        //------------------- Команда сохраняющая результат тестового сканирования в пакет ----------------------

        /// <summary>
        /// можно ли сохранить результаты в пакет
        /// </summary>
        /// <returns></returns>
        private bool CanSave() => AllImages?.Any() == true;

        /// <summary>
        /// команда сохраняет результаты тестового сканирования
        /// </summary>
        private void Save()
        {
            // The file name is built from the station, the exam, and the auditory and work counts
            // in the current statistic.
            var name = _exportService.TestPackageFileName(ExamInfo.Station, ExamInfo.CurrentExam, ScanStatistic.AuditoryCount, ScanStatistic.WorksCount
            );
            var selectFile = new CommonSaveFileDialog
            {
                DefaultExtension = @"tiff",
                DefaultFileName = name,
                Filters = { new CommonFileDialogFilter(@"TIFF", @"tiff") }
            };

            // Closing or cancelling the dialog saves nothing.
            if (selectFile.ShowDialog(Application.Current.MainWindow) != CommonFileDialogResult.Ok) return;

            var file = selectFile.FileName;

            try
            {
                _exportService.SaveTestScanPackage(file, ExamInfo.Station, ExamInfo.CurrentExam, AllImages);

                // The file is highlighted in Explorer only after the save has succeeded.
                Process.Start("explorer.exe", "/select, " + file);
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }

        //------------------- Команда проведения тестового сканирования ----------------------

        /// <summary>
        /// Команда для проведения тестового сканирования
        /// </summary>
        private async void Commit()
        {
            var list = ScanStatistic.Roots.GetAllNodes();
            // The summary dialog opens if any node is not Successfull. Completion then happens
            // only if the operator confirms with OK. If every node passes, completion is
            // immediate.
            if (list.Any(i => i.State != CheckRuleResult.Successfull))
            {
                //список ошибок
                var source = list.Where(i => !string.IsNullOrEmpty(i.Message)
                                             && (i.State == CheckRuleResult.CriticalFailed || i.State == CheckRuleResult.WarningFailed)).ToList();
                var d = new DialogParameters { { "items", source } };

                _dialogService.ShowDialog("TestScanSummaryView", d, ShowTestSummaryCallback);
                return;
            }

            await CompleteTestScan();
        }

        /// <summary>
        /// определяет успешное завершение тестового сканирования
        /// </summary>
        /// <returns></returns>
        private async Task CompleteTestScan()
        {
            //указываем на то, что этап тестового сканирования завершен успешно
            await _requirementsService.SetTestScanCompleted(ExamInfo.CurrentExam, true);
            // Navigation happens only after the completion flag has been stored.
            MoveTo("TechRequirementsView");
        }

        /// <summary>
        /// Обрабатывает выбор на форме сводки разбора тестового сканирования
        /// </summary>
        /// <param name="result"></param>
        private async void ShowTestSummaryCallback(IDialogResult result)
        {
            if (result.Result == ButtonResult.OK)
            {
                await CompleteTestScan();
            }
        }

        private bool CanCommit() => true;

        /// <summary>
        /// Команда для отмены проведения тестового сканирования
        /// </summary>
        private async void Cancel()
        {
            // The test scan state is reset before returning to the requirements step.
            await _requirementsService.ResetTestScanState(ExamInfo.CurrentExam.Id);
            MoveTo("TechRequirementsView");
        }

        private bool CanCancel() => true;

        #endregion

        #region Переопределения

        /// <summary>
        /// Событие происходит после загрузки шага
        /// </summary>
        protected override async void StepLoaded()
        {
            base.StepLoaded();

            //задаем заголовок блока информации о работе оператора (аудитория,станция и т.д.)
            _regionManager.RequestNavigate(Regions.TestViewInfoBlock,
                new Uri("TestViewInfoBlock", UriKind.RelativeOrAbsolute));

            //подписываемся на события сканирования
            _scanManager.OnScanningCompleted += ScanningCompleted;
            //событие после сканирования и сохранения всех материалов пачки
            _scanManager.OnScanProcessCompleted += ScanProcessCompleted;

            //загрузка тестовых материалов
            await Load();
        }

        /// <inheritdoc />
        protected override void StepUnloaded()
        {
            base.StepUnloaded();

            _scanManager.OnScanningCompleted -= ScanningCompleted;
            _scanManager.OnScanProcessCompleted -= ScanProcessCompleted;
        }

        #endregion

        #region Загрузка тестовых материалов

        //загружает и отображает все материалы тестового сканирования
        private async Task Load()
        {
            try
            {
                SetIsBusy("Загрузка тестовой аудитории...");
                // Creates the test auditory if the current exam has none. CanStartScan stays false
                // until this has been assigned.
                TestAuditory = await ExamService.GetOrCreateTestAuditory(ExamInfo.CurrentExam);

                await LoadScans(TestAuditory);

                ReleaseIsBusy();
            }
            catch (Exception ex)
            {
                ReleaseIsBusy();
                ShowError(ex);
            }
        }

        //загружает и подсчитывает все материалы тестового сканирования
        private async Task LoadScans(Auditory auditory)
        {
            try
            {
                SetIsBusy("Загрузка изображений...");

                var scaned = await _scanService.GetAuditoryScansAsync(auditory.Id, false);
                // Mandatory blank types depend on the current subject, so the statistic changes
                // with it.
                var blanks = _statisticService.GetMandatoryBlankTypes(ExamInfo.CurrentSubject);

                // Displayed order is by BlankNumber. The statistic below is computed from the
                // unsorted list.
                AllImages = scaned.OrderBy(s => s.BlankNumber).ToList();

                SetIsBusy("Подсчет статистики...");

                ScanStatistic = _testScanService.GetStatistic(ExamInfo.Station, ExamInfo.CurrentExam,
                    scaned, blanks);

                await ShowExistingScans();

                ReleaseIsBusy();
            }
            catch (Exception ex)
            {
                ReleaseIsBusy();
                ShowError(ex);
            }
        }

        /// <summary>
        /// загружает существующие изображения
        /// </summary>
        private async Task ShowExistingScans()
        {
            try
            {
                SetIsBusy("Обработка изображений...");

                // Post is asynchronous and ordered. The clear is queued now, and the replacement
                // below is queued after the bitmaps are built, so the UI shows an empty list
                // meanwhile.
                _synchronizationContext.Post(o => { ImageListViewModel.Images.Clear();}, null);

                var data = await Task.Factory.StartNew(() =>
                {
                    // Items are mapped from AllImages, so LoadScans must assign it before this
                    // runs.
                    var result = _mapper.Map<List<ImageItemViewModel>>(AllImages);

                    Parallel.ForEach(result, item =>
                    {
                        var scan = AllImages.First(i => i.Id == item.ScanKey);
                        item.ImageName = _scanService.GetScanName(scan, ExamInfo.CurrentSubject);
                        // Rotation comes from the stored scan. RotateLeft and RotateRight update
                        // scan.Image.CurrentRotation so a reload keeps the rotation.
                        item.Data = scan.Image.Data.BytesToBitmapImage(scan.Image.CurrentRotation);
                        item.Height = _size.Height;
                        item.Width = _size.Width;
                    });

                    return result;
                });

                _synchronizationContext.Post(o =>
                {
                    ImageListViewModel.Images = new ObservableCollection<ImageItemViewModel>(data);
                }, null);

                ReleaseIsBusy();
            }
            catch (Exception ex)
            {
                ReleaseIsBusy();
                ShowError(ex);
            }
            finally
            {
                ReleaseIsBusy();
            }
        }

        //обрабатывает событие после сканирования и сохранения всех материалов пачки
        private async void ScanProcessCompleted(object sender, ScanCompletedEventArgs e)
        {
            try
            {
                // The finally below runs on every exit from this block, including the early
                // returns. So busy is released even for events raised for other senders, and after
                // an error or cancel.
                if (!(sender is TestScanViewModel)) return;

                if (e.HasError)
                {
                    ShowError(e.Error);
                    return;
                }
                if (e.IsCanceled)
                {
                    ShowError(e.Error);
                    return;
                }
            }
            finally
            {
                ReleaseIsBusy();
            }

            // Busy is set again because the finally above has already released it.
            SetIsBusy("Упорядочивание изображений...");
            try
            {
                await _scanService.OrderScansAsync(ExamInfo.Station, ExamInfo.CurrentExam, e.AuditoryId, false);
                TestAuditory = await ExamService.GetAuditoryAsync(ExamInfo.CurrentExam.Id, e.AuditoryId);
            }
            catch (Exception ex)
            {
                // LoadScans below still shows the scans and releases busy.
                ShowError(ex);
            }

            // The filter is reset to all scans before reloading, so newly scanned pages are not
            // hidden by an earlier filter.
            _imageCache.ScanFilter = Statistic.All;
            await LoadScans(TestAuditory);
        }

        //обработка сообщения об окончании сканирования
        private void ScanningCompleted(object sender, System.EventArgs args)
        {
            if (!(sender is TestScanViewModel)) return;

            // Replaces the "scanning" message while the batch is still being saved.
            // ScanProcessCompleted releases it.
            SetIsBusy("Обработка изображений...");
        }

        #endregion

        #region Вспомогательные процедуры

        private bool CanRotate() => ImageListViewModel.SelectedItem != null;

        /// <summary>
        /// обработка вызова процедуры поворота изображений
        /// </summary>
        private async void RotateLeft()
        {
            // The result is written back to the item itself, which stays valid if the list is
            // filtered or reloaded during the await.
            var item = ImageListViewModel.SelectedItem;

            var scan = AllImages.First(s => s.Id == item.ScanKey);
            var result = await _scanService.RotateImageLeftAsync(new ImageRotationArg()
            {
                CurrentRotation = item.CurrentRotation, ImageId = item.ScanKey
            });
            item.Data = result.Image.BytesToBitmapImage(result.CurrentRotation, false);
            item.CurrentRotation = result.CurrentRotation;
            // The backing scan is updated too, so later redraws from AllImages show the same
            // rotation as the view item.
            scan.Image.CurrentRotation = result.CurrentRotation;
        }

        /// <summary>
        /// обработка вызова процедуры поворота изображений
        /// </summary>
        private async void RotateRight()
        {
            var item = ImageListViewModel.SelectedItem;

            var scan = AllImages.First(s => s.Id == item.ScanKey);
            var result = await _scanService.RotateImageRightAsync(new ImageRotationArg()
            {
                CurrentRotation = item.CurrentRotation, ImageId = item.ScanKey
            });
            item.Data = result.Image.BytesToBitmapImage(result.CurrentRotation, false);
            item.CurrentRotation = result.CurrentRotation;
            scan.Image.CurrentRotation = result.CurrentRotation;
        }

        #endregion

        #region INavigationAware

        /// <inheritdoc />
        public void OnNavigatedTo(NavigationContext navigationContext)
        {
        }

        /// <inheritdoc />
        public bool IsNavigationTarget(NavigationContext navigationContext)
        {
            // Returning true lets Prism reuse this instance when navigation targets this view.
            return true;
        }

        /// <inheritdoc />
        public void OnNavigatedFrom(NavigationContext navigationContext)
        {
        }

        #endregion
        
    }
}

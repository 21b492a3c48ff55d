/*
 * Runs the scanning step of a wizard. Its commands open dialogs and call the scan and exam
 * services, load the current auditory's scans into the shared ImageCache, filter them into
 * ImageListViewModel, and refresh the statistic panel after each change. Most actions follow the
 * same path: change data through ScanService, ExamService or _scanManager, put the returned
 * auditory into ExamInfo.CurrentAuditory, then call RefreshStatisticPanel and ShowExistingScans to
 * reload and refilter the images. StepLoaded and StepUnloaded add and remove the scan-manager
 * handlers and global commands in pairs. Image-list and preview-button updates are queued through
 * the SynchronizationContext captured in the constructor.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Kim.Common.Infrastructure.Enums;
using Kim.Crypto.Interfaces;
using Kim.Extension;
using Loyc;
using Prism.Commands;
using Prism.Events;
using Prism.Regions;
using Prism.Services.Dialogs;
using Scanner.Engine;
using Scanner.Engine.Core;
using Scanner.Engine.Core.Auditory;
using Scanner.Engine.Dto;
using Scanner.Engine.Enums;
using Scanner.Engine.Exceptions;
using Scanner.Engine.Extensions;
using Scanner.Engine.Interfaces;
using Scanner.Engine.Services;
using Scanner.Engine.Utils;
using Scanner.UI.Base;
using Scanner.UI.Controls.ViewModels;
using Scanner.UI.Core;
using Scanner.UI.Extensions;
using Scanner.WpfUtils;
using Scanner.WpfUtils.Commands;
using Scanner.WpfUtils.Resources;
using Scheduler.Core.Enums;
using WpfUtils.Helpers;
using RelayCommand = WpfUtils.Helpers.RelayCommand;

namespace Scanner.UI.Wizard.ViewModels
{
    /// <summary>
    /// The class is also a Prism navigation target. IsNavigationTarget always returns true, so the
    /// existing instance is reused, and each navigation to it only refreshes the statistic panel.
    /// </summary>
    public class ScanViewModel : StepBaseViewModel, INavigationAware
    {
        #region Fields

        private readonly IDialogService _dialogService;
        private readonly IScanManager _scanManager;
        private readonly IStatisticService _statisticService;
        private readonly IHelpService _helpService;
        private readonly INotificationService _notificationService;
        private readonly IRegionManager _regionManager;
        private readonly IConfigurationService _configurationService;
        /// <summary>
        /// Supplies the text returned by Description.
        /// </summary>
        private readonly ScanView _resource;
        /// <summary>
        /// Captured in the constructor. Every Post call queues image-list clears and assignments,
        /// preview-button visibility and the end-of-scan panel refresh onto this context. The view
        /// model must therefore be built on a thread that has one.
        /// </summary>
        private readonly SynchronizationContext _synchronization;
        /// <summary>
        /// Registered with the global FilterScansCommand only while the step is loaded. It receives
        /// the Statistic to filter by.
        /// </summary>
        private readonly ICommand _filterCommand;
        /// <summary>
        /// A separate instance from ShowHelpCommand with the same handlers. It is the one
        /// registered with the global help command in StepLoaded.
        /// </summary>
        private readonly ICommand _helpCommand;

        #endregion

        #region Properties

        /// <summary>
        /// Shared store for the auditory's scans, the active ScanFilter and the selected item. Both
        /// MoveNext and MovePrevious clear it when leaving the step.
        /// </summary>
        public ImageCache Cache { get; }

        public override string Title => "Сканирование";

        public override string Description => _resource.Description;

        public override ExamState CurrentState => ExamState.Organizator;

        public override StepType StepType => StepType.Organizator;

        public override string StepName => "ScanView";

        public override bool IsBreadCrumbVisible => false;

        public override string NextButtonText => "Перейти к экспорту";

        public ICommand ChangeScannerCommand { get; set; }

        public ICommand CalibrateScannedCommand { get; set; }

        public ICommand ScanCommand { get; set; }

        public ICommand SelectAuditoryCommand { get; set; }

        public ICommand EditAuditoryCommand { get; set; }

        public ICommand ShowHelpCommand { get; set; }

        public ImageListViewModel ImageListViewModel { get; set; }

        public PreviewButtonsViewModel PreviewButtonsViewModel { get; set; }

        /// <summary>
        /// Set once in the constructor from the configuration service.
        /// </summary>
        public ExamType ExamType
        {
            get { return GetValue(() => ExamType); }
            set { SetValue(() => ExamType, value); }
        }

        /// <summary>
        /// Gates CanStartScan when the provider is Twain. UpdateCalibrationState, both Calibrate
        /// overloads and the calibration dialog callback write it.
        /// </summary>
        public bool ScannerCalibrated
        {
            get { return GetValue(() => ScannerCalibrated); }
            set { SetValue(() => ScannerCalibrated, value); }
        }

        /// <summary>
        /// Name of the scanner stored for the current exam through ScanService. A null or empty
        /// value means no scanner is chosen, and StartScan refuses to run.
        /// </summary>
        public string Scanner
        {
            get
            {
                return GetValue(() => Scanner);
            }
            set
            {
                SetValue(() => Scanner, value);
            }
        }
        #endregion

        #region Ctors

        /// <summary>
        /// Used only by the designer. It leaves every service, command and child view model null.
        /// </summary>
        [DesignOnly(true)]
        public ScanViewModel()
        {
        }

        public ScanViewModel(
            ImageListViewModel imageListView,
            IScanManager scanManager,
            ImageCache imageCache,
            IDialogService dialogService,
            IStatisticService statisticService,
            INotificationService notificationService,
            IHelpService helpService,
            IRegionManager regionManager,
            IConfigurationService configurationService,
            ScanView resource
            )
        {
            // Must run before anything posts to _synchronization. Handlers such as
            // UpdatePreviewCommands depend on it.
            _synchronization = SynchronizationContext.Current;
            _scanManager = scanManager;
            Cache = imageCache;
            _dialogService = dialogService;
            _statisticService = statisticService;
            _notificationService = notificationService;
            _helpService = helpService;
            _regionManager = regionManager;
            _configurationService = configurationService;
            _resource = resource;
            // Read once here, so a later configuration change does not update ExamType.
            ExamType = _configurationService.ExamType;
            _filterCommand = new RelayCommand<Statistic>(Filtering);
            _helpCommand = new RelayCommand(ShowHelp, CanShowHelp);

            ScanCommand = new RelayCommand(StartScan, CanStartScan);
            ChangeScannerCommand = new RelayCommand(ChangeScanner, CanChangeScanner);
            CalibrateScannedCommand = new RelayCommand(Calibrate, CanCalibrate);
            EditAuditoryCommand = new RelayCommand(EditAuditory, CanEditAuditory);
            SelectAuditoryCommand = new RelayCommand(SelectAuditory);
            // A different RelayCommand instance from _helpCommand, bound for local use in the
            // view.
            ShowHelpCommand = new RelayCommand(ShowHelp, CanShowHelp);
            ImageListViewModel = imageListView;
            // Shows the scans as a horizontal strip of previews.
            ImageListViewModel.Orientation = Orientation.Horizontal;
            ImageListViewModel.MouseDoubleClickCommand = new RelayCommand<ImageItemViewModel>(MouseDoubleClickHandler);
            // A drag-and-drop reorder in the list is written back to Cache.Scans and saved; see
            // ImageListViewModel_OnBlankMoved.
            ImageListViewModel.OnBlankMoved += ImageListViewModel_OnBlankMoved;
            // Mirrors the list selection into the cache so other views sharing Cache see the same
            // item.
            ImageListViewModel.OnSelectedItemChanged += (selectedItem) => Cache.SelectedItem = selectedItem;
            PreviewButtonsViewModel = new PreviewButtonsViewModel();
            // SwitchToPreview, FitToHeight and FitToWidth stay hidden on this step. Link,
            // SetCurrentSubject, IgnoreNotifications and ChangeBlankType start hidden, and
            // UpdatePreviewCommands may show them later.
            PreviewButtonsViewModel.HideCommand(PreviewButtonsViewModel.Commands.SwitchToPreview);
            PreviewButtonsViewModel.HideCommand(PreviewButtonsViewModel.Commands.FitToHeight);
            PreviewButtonsViewModel.HideCommand(PreviewButtonsViewModel.Commands.FitToWidth);
            PreviewButtonsViewModel.HideCommand(PreviewButtonsViewModel.Commands.IgnoreNotifications);
            PreviewButtonsViewModel.HideCommand(PreviewButtonsViewModel.Commands.SetCurrentSubject);
            PreviewButtonsViewModel.HideCommand(PreviewButtonsViewModel.Commands.ChangeBlankType);
            PreviewButtonsViewModel.HideCommand(PreviewButtonsViewModel.Commands.Link);
            // Every preview button is bound to a handler here, including the hidden ones, so a
            // button that is shown later already has its command.
            PreviewButtonsViewModel.SwitchToDetailCommand = new RelayCommand(MoveToDetailView, CanMoveToDetailView);
            PreviewButtonsViewModel.SelectAllCommand = new RelayCommand(SelectAll, CanSelectAll);
            PreviewButtonsViewModel.DeleteCommand = new RelayCommand(Delete, CanDelete);
            PreviewButtonsViewModel.LinkCommand = new RelayCommand(LinkBlanks, CanLinkBlanks);
            PreviewButtonsViewModel.RotateRightCommand = new RelayCommand(RotateRight, CanRotate);
            PreviewButtonsViewModel.RotateLeftCommand = new RelayCommand(RotateLeft, CanRotate);
            PreviewButtonsViewModel.ZoomInCommand = new RelayCommand(ZoomIn, CanZoomIn);
            PreviewButtonsViewModel.ZoomOutCommand = new RelayCommand(ZoomOut, CanZoomOut);
            PreviewButtonsViewModel.IgnoreNotificationsCommand = new RelayCommand(IgnoreNotifications, CanIgnoreNotifications);
            PreviewButtonsViewModel.ChangeBlankTypeCommand = new RelayCommand(ChangeBlankType, CanChangeBlankType);
            PreviewButtonsViewModel.SetCurrentSubjectCommand = new RelayCommand(SetCurrentSubject, CanSetCurrentSubject);
            PreviewButtonsViewModel.SetCommentCommand = new RelayCommand(SetComment, CanSetComment);

            // These handlers are attached once per instance, not in StepLoaded. Exam and auditory
            // changes are therefore handled even while the step is unloaded.
            ExamInfo.OnCurrentAuditoryChanged += CurrentAuditoryChanged;
            ExamInfo.OnCurrentExamChanged += CurrentExamChanged;
            // Asks the scan manager to enumerate scanners as soon as the view model is built.
            _scanManager.GetScanners();
        }

        /// <summary>
        /// An async void event handler. ShowExistingScans catches its own exceptions, so a failed
        /// reload is shown to the user instead of being thrown here.
        /// </summary>
        private async void CurrentExamChanged()
        {
            RefreshStatisticPanel();
            await ShowExistingScans();
        }


        #endregion

        #region Comment

        /// <summary>
        /// Allowed only when at least one item is selected and every selected item passes this
        /// check: its BadFormat with the Comment bit removed is non-zero and contains no flags
        /// beyond BadScanSequence. Example: BadScanSequence | Comment masks to BadScanSequence, so
        /// it is allowed. Comment alone masks to 0, so it is rejected.
        /// </summary>
        private bool CanSetComment()
        {
            var badFormatType = BadFormatType.BadScanSequence;

            return ImageListViewModel?.SelectedItems?.OfType<ImageItemViewModel>().Any() == true &&
                ImageListViewModel?.SelectedItems?.OfType<ImageItemViewModel>().All(s => (s.BadFormat & ~BadFormatType.Comment) != 0 && badFormatType.HasFlag(s.BadFormat & ~BadFormatType.Comment)) == true;
        }

        /// <summary>
        /// The existing Attention text is used as the starting comment only when exactly one item
        /// is selected. With several items selected, the dialog opens with an empty comment.
        /// </summary>
        private void SetComment()
        {
            string comment = string.Empty;
            if (ImageListViewModel?.SelectedItems?.OfType<ImageItemViewModel>().Count() == 1)
            {
                comment = ImageListViewModel?.SelectedItems?.OfType<ImageItemViewModel>().First().Attention;
            }

            // The dialog gets the scan keys and returns them unchanged in its result, so the
            // callback saves against the same set.
            var keys = ImageListViewModel?.SelectedItems?.OfType<ImageItemViewModel>()?.Select(i => i.ScanKey)?.ToList();

            var parameters = new DialogParameters
            {
                { "keys", keys },
                { "comment", comment }
            };
            _dialogService.ShowDialog("SetCommentView", parameters, SetCommentCallback);
        }

        /// <summary>
        /// After saving, it reloads the auditory and rebuilds the list. The active filter is read
        /// before ShowExistingScans, because that call resets filtering to Statistic.All. Filter
        /// then restores the user's previous view.
        /// </summary>
        private async void SetCommentCallback(IDialogResult r)
        {
            if (r.Result != ButtonResult.OK) return;

            var comment = r.Parameters.GetValue<string>("comment");
            var keys = r.Parameters.GetValue<List<Guid>>("keys");

            await ScanService.SetCommentAsync(ExamInfo.Station, ExamInfo.CurrentAuditory, ExamInfo.CurrentSubject,
                keys, comment);
            var auditory = ExamInfo.CurrentAuditory;
            ExamInfo.CurrentAuditory = await ExamService.GetAuditoryAsync(ExamInfo.CurrentExam.Id, auditory.Id);
            RefreshStatisticPanel();
            var blankStatus = Cache.ScanFilter;
            await ShowExistingScans();
            await Filter(blankStatus);
        }

        /// <summary>
        /// The updated flag is ignored. Button visibility is always recomputed on the captured
        /// context.
        /// </summary>
        private void CurrentAuditoryChanged(bool updated)
        {
            _synchronization.Post(UpdatePreviewCommands, null);
        }

        /// <summary>
        /// Sets button visibility from the current subject and auditory. Link appears only for a
        /// linked blank set. For a non-staff auditory exactly one of IgnoreNotifications and
        /// ChangeBlankType is visible: the first while notifications are still enforced, the second
        /// once they are ignored globally or for this auditory. A staff or null auditory hides
        /// both.
        /// </summary>
        private void UpdatePreviewCommands(object state)
        {
            if (ExamInfo.CurrentSubject?.BlankSetType == BlankSetType.Linked)
            {
                PreviewButtonsViewModel.ShowComand(PreviewButtonsViewModel.Commands.Link);
            }
            else
                PreviewButtonsViewModel.HideCommand(PreviewButtonsViewModel.Commands.Link);

            if (_statisticService.CanBeOtherSubject && ExamInfo.CurrentAuditory?.IsStaff == false)
                PreviewButtonsViewModel.ShowComand(PreviewButtonsViewModel.Commands.SetCurrentSubject);
            else
                PreviewButtonsViewModel.HideCommand(PreviewButtonsViewModel.Commands.SetCurrentSubject);

            if (!_statisticService.IgnoreNotifications && ExamInfo.CurrentAuditory?.IsStaff == false &&
                ExamInfo.CurrentAuditory?.IgnoreNotifications == false)
                PreviewButtonsViewModel.ShowComand(PreviewButtonsViewModel.Commands.IgnoreNotifications);
            else
                PreviewButtonsViewModel.HideCommand(PreviewButtonsViewModel.Commands.IgnoreNotifications);

            if (ExamInfo.CurrentAuditory != null && !ExamInfo.CurrentAuditory.IsStaff &&
                (_statisticService.IgnoreNotifications || ExamInfo.CurrentAuditory?.IgnoreNotifications == true))
                PreviewButtonsViewModel.ShowComand(PreviewButtonsViewModel.Commands.ChangeBlankType);
            else
                PreviewButtonsViewModel.HideCommand(PreviewButtonsViewModel.Commands.ChangeBlankType);

            // Raises a change for the whole button view model so the bound toolbar picks up the
            // new visibility.
            NotifyPropertyChanged(() => PreviewButtonsViewModel);
            UpdateCalibrationState();
            // Every auditory change resets the cache filter to show all scans.
            Cache.ScanFilter = Statistic.All;
        }
        #endregion

        #region Scanning

        /// <summary>
        /// Вычисление состояния готовности сканера
        /// </summary>
        private void UpdateCalibrationState()
        {
            if (_scanManager.ProviderType == ScanProviderType.Simulated)
            {
                ScannerCalibrated = true;
                return;
            }
            Scanner = null;
            if (ExamInfo.CurrentExam != null)
            {
                // The scanner name is stored per exam, so it is looked up by the current exam id.
                Scanner = ScanService.GetScanner(ExamInfo.CurrentExam.Id);
            }
            if (string.IsNullOrEmpty(Scanner))
            {
                ScannerCalibrated = false;
                return;
            }

            // The profile depends on the scanner, the exam and the auditory, so it is rebuilt on
            // each check.
            var profileName = _scanManager.GetScannerProfileName(Scanner, ExamInfo.CurrentExam, ExamInfo.CurrentAuditory);

            try
            {
                _scanManager.CheckReadyForScan(Scanner, profileName);
                ScannerCalibrated = true;
            }
            catch (Exception)
            {
                ScannerCalibrated = false;
            }
        }
        #endregion

        #region IgnoreNotifications

        /// <summary>
        /// Offered only for a loaded non-staff auditory that does not already ignore notifications.
        /// A null auditory fails both comparisons.
        /// </summary>
        private bool CanIgnoreNotifications()
        {
            return ExamInfo.CurrentAuditory?.IsStaff == false && ExamInfo.CurrentAuditory?.IgnoreNotifications == false;
        }

        private void IgnoreNotifications()
        {
            // Shown non-modally. The callback does the work only when the activation dialog
            // returns OK.
            _dialogService.Show("ActivationCodeView", null, IgnoreNotificationCallback);
        }

        private async void IgnoreNotificationCallback(IDialogResult r)
        {
            if (r.Result != ButtonResult.OK) return;
            SetIsBusy("Обновление данных по аудитории...");
            // The service returns the updated auditory, which replaces the current one.
            ExamInfo.CurrentAuditory = await ExamService.SetIgnoreNotificationsAsync(ExamInfo.CurrentAuditory.Id);
            ReleaseIsBusy();
        }
        #endregion

        #region SetCurrentSubject



        /// <summary>
        /// Needs a current subject and at least one selected item. Every selected item must be
        /// allowed for that subject and carry a different subject code, so items already on the
        /// subject disable the command.
        /// </summary>
        private bool CanSetCurrentSubject()
        {

            if (ExamInfo.CurrentSubject == null) return false;
            var items = ImageListViewModel?.SelectedItems?.OfType<ImageItemViewModel>().ToList() ??
                        new List<ImageItemViewModel>();
            return items.Any() && items.All(s => s.IsAllowedForSubject(ExamInfo.CurrentSubject) && s.SubjectCode != ExamInfo.CurrentSubject.Code);
        }

        private async void SetCurrentSubject()
        {
            try
            {
                if (System.Windows.MessageBox.Show("Выбранным бланкам будет установлен текущий предмет экзамена.\nПродолжить?", "Установка текущего предмета", MessageBoxButton.YesNo, MessageBoxImage.Question) != MessageBoxResult.Yes) return;
                var items = ImageListViewModel?.SelectedItems?.OfType<ImageItemViewModel>().ToList() ??
                            new List<ImageItemViewModel>();
                SetIsBusy("Устанавливаем текущий предмет для бланков...");
                var sb = new StringBuilder();
                // The log text is built before the service call, so each line records the item's
                // old SubjectCode next to the new code.
                sb.AppendLine($"Изменение кода предмета по экзамену {ExamInfo.CurrentExam.SubjectName} {ExamInfo.CurrentExam.ExamDate:dd.MM.yyyy}");
                foreach (var item in items)
                {
                    sb.AppendLine($"Изображению {item.BlankType.GetDescription()} изменен предмет с {item.SubjectCode} на {ExamInfo.CurrentSubject.Code}");
                }
                await ScanService.SetCurrentSubjectAsync(ExamInfo.Station, ExamInfo.CurrentAuditory, ExamInfo.CurrentSubject, items.Select(s => s.ScanKey).ToList());
                ScanLogger.Info(sb.ToString());
                SetIsBusy("Упорядочиваем бланки...");
                // Statistics are recalculated first. The fresh auditory then feeds Sort for
                // non-staff auditories; staff auditories use it as is, without sorting.
                var auditory =
                    await ScanService.UpdateStatisticAsync(ExamInfo.Station, ExamInfo.CurrentAuditory,
                        ExamInfo.CurrentSubject);
                if (!ExamInfo.CurrentAuditory.IsStaff)
                {
                    ExamInfo.CurrentAuditory =
                        await
                            _scanManager.Sort(ExamInfo.Station, ExamInfo.CurrentExam, auditory,
                                _statisticService.IsFullSet(auditory));
                }
                else
                {
                    ExamInfo.CurrentAuditory =
                        auditory;
                }
                RefreshStatisticPanel();
                await ShowExistingScans();
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }
        #endregion

        #region ChangeBlankType
        /// <summary>
        /// Only when notifications are ignored, globally or for the auditory, and only when every
        /// selected item is a Bad blank. An empty selection returns false.
        /// </summary>
        private bool CanChangeBlankType()
        {
            var items = ImageListViewModel?.SelectedItems?.OfType<ImageItemViewModel>().ToList() ??
                        new List<ImageItemViewModel>();

            if (_statisticService.IgnoreNotifications ||
                (ExamInfo.CurrentAuditory?.IgnoreNotifications == true))
                return items.Any() && items.All(s => s.BlankType == BlankBarcodeType.Bad);
            return false;
        }

        private void ChangeBlankType()
        {
            // The dialog receives the current subject and returns the chosen BlankBarcodeType
            // under "blankType".
            var parameters = new DialogParameters { { "subject", ExamInfo.CurrentSubject } };
            _dialogService.ShowDialog("SelectBlankTypeView", parameters, ChangeBlankTypeCallback);
        }

        private async void ChangeBlankTypeCallback(IDialogResult r)
        {
            try
            {

                if (r.Result != ButtonResult.OK) return;

                var blankType = r.Parameters.GetValue<BlankBarcodeType>("blankType");
                // The selection is read when the dialog closes, not when it opens.
                var items = ImageListViewModel?.SelectedItems?.OfType<ImageItemViewModel>().ToList();

                SetIsBusy("Меняем тип бланков...");
                var auditory = await ScanService.ChangeBlankTypeAsync(ExamInfo.Station, ExamInfo.CurrentAuditory,
                    ExamInfo.CurrentSubject, items.Select(s => s.ScanKey).ToList(), blankType);

                SetIsBusy("Упорядочиваем бланки...");
                // Staff auditories use the service result directly. Others are re-sorted, the same
                // as after SetCurrentSubject.
                if (auditory.IsStaff)
                {
                    ExamInfo.CurrentAuditory = auditory;
                }
                else
                {
                    ExamInfo.CurrentAuditory =
                        await
                            _scanManager.Sort(ExamInfo.Station, ExamInfo.CurrentExam, auditory,
                                _statisticService.IsFullSet(auditory));
                }
                RefreshStatisticPanel();
                await ShowExistingScans();
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }
        #endregion

        #region Zoom

        /// <summary>
        /// ImageCache.CurrentPreviewSize is used through the type name, so the zoom level is static
        /// and shared. Zooming out is allowed while both dimensions are strictly above
        /// ScanConstants.PreviewSize and there are images.
        /// </summary>
        private bool CanZoomOut()
        {
            if (ImageListViewModel.Images?.Any() == true)
                return ImageCache.CurrentPreviewSize.Height > ScanConstants.PreviewSize.Height && ImageCache.CurrentPreviewSize.Width > ScanConstants.PreviewSize.Width;
            return false;
        }

        private void ZoomOut()
        {
            // The new size comes from ScanService with PreviewSize as the bound. Each preview is
            // then resized in place, without reloading.
            ImageCache.CurrentPreviewSize = ScanService.ZoomOut(ImageCache.CurrentPreviewSize, ScanConstants.PreviewSize);
            foreach (var image in ImageListViewModel.Images)
            {
                image.Height = ImageCache.CurrentPreviewSize.Height;
                image.Width = ImageCache.CurrentPreviewSize.Width;
            }
        }
        /// <summary>
        /// Zooming in is allowed while both dimensions are strictly below
        /// ScanConstants.MaxPreviewSize and the list has images.
        /// </summary>
        private bool CanZoomIn()
        {
            if (ImageListViewModel.Images?.Any() == true)
                return ImageCache.CurrentPreviewSize.Height < ScanConstants.MaxPreviewSize.Height && ImageCache.CurrentPreviewSize.Width < ScanConstants.MaxPreviewSize.Width;
            return false;
        }

        private void ZoomIn()
        {
            ImageCache.CurrentPreviewSize = ScanService.ZoomIn(ImageCache.CurrentPreviewSize, ScanConstants.MaxPreviewSize);
            foreach (var image in ImageListViewModel.Images)
            {
                image.Height = ImageCache.CurrentPreviewSize.Height;
                image.Width = ImageCache.CurrentPreviewSize.Width;
            }
        }
        #endregion

        #region Help
        /// <summary>
        /// Also guards the globally registered _helpCommand. ShowHelp reads
        /// CurrentAuditory.IsStaff, which this non-null check protects.
        /// </summary>
        private bool CanShowHelp()
        {
            return ExamInfo.CurrentExam != null && ExamInfo.CurrentAuditory != null;
        }

        private void ShowHelp()
        {
            var help = _helpService.GetHelp(ExamInfo.CurrentSubject, ExamInfo.CurrentAuditory.IsStaff);
            var parameters = new DialogParameters() { { "help", help } };
            // Non-modal, with no callback.
            _dialogService.Show("HelpView", parameters, null);
        }
        #endregion

        #region Rotate
        /// <summary>
        /// Rotation works on the single SelectedItem, not on the whole multi-selection.
        /// </summary>
        private bool CanRotate()
        {
            return ImageListViewModel.SelectedItem != null;
        }

        /// <summary>
        /// The selected item must have a matching scan in Cache.Scans, otherwise First throws. The
        /// list index is taken before the await, and the result updates both the list item and the
        /// cached scan's rotation so they stay in step.
        /// </summary>
        private async void RotateLeft()
        {
            var item = ImageListViewModel.SelectedItem;
            var index = ImageListViewModel.Images.IndexOf(item);
            var scan = Cache.Scans.First(s => s.Id == item.ScanKey);

            var res = await ScanService.RotateImageLeftAsync(new ImageRotationArg
            {
                CurrentRotation = item.CurrentRotation,
                ImageId = item.ScanKey
            });
            ImageListViewModel.Images[index].Data =
                res.Image.BytesToBitmapImage(res.CurrentRotation, freeze: false);
            ImageListViewModel.Images[index].CurrentRotation = res.CurrentRotation;
            scan.Image.CurrentRotation = res.CurrentRotation;
        }

        /// <summary>
        /// Mirrors RotateLeft, using the right-rotation service call.
        /// </summary>
        private async void RotateRight()
        {
            var item = ImageListViewModel.SelectedItem;
            var index = ImageListViewModel.Images.IndexOf(item);
            var scan = Cache.Scans.First(s => s.Id == item.ScanKey);
            var res = await ScanService.RotateImageRightAsync(new ImageRotationArg
            {
                CurrentRotation = item.CurrentRotation,
                ImageId = item.ScanKey
            });
            ImageListViewModel.Images[index].Data =
                res.Image.BytesToBitmapImage(res.CurrentRotation, freeze: false);
            ImageListViewModel.Images[index].CurrentRotation = res.CurrentRotation;
            scan.Image.CurrentRotation = res.CurrentRotation;
        }

        /// <summary>
        /// Moves one scan in Cache.Scans. The target index is looked up after removal, so it refers
        /// to the list without the moved scan. Example: [A,B,C,D] moving A before D removes A to
        /// get [B,C,D], finds D at 2 and gives [B,C,A,D]. Moving D after A gives [A,D,B,C].
        /// </summary>
        private async void ImageListViewModel_OnBlankMoved(object sender, BlankMovedEventArgs e)
        {
            try
            {
                var move = Cache.Scans.First(s => s.Id == e.Moved);
                Cache.Scans.Remove(move);

                if (e.MoveBefore != null)
                {
                    var moveTo = Cache.Scans.FindIndex(s => s.Id == e.MoveBefore);
                    Cache.Scans.Insert(moveTo, move);
                }
                else
                {
                    // If MoveAfter is not found, FindIndex returns -1. Adding 1 makes 0, so the
                    // scan goes to the front.
                    var moveTo = Cache.Scans.FindIndex(s => s.Id == e.MoveAfter) + 1;
                    Cache.Scans.Insert(moveTo, move);
                }

                // The reordered list passes through ChangeSequence and then CheckLinks. The result
                // replaces Cache.Scans before it is saved.
                var scans = Cache.Scans.ChangeSequence().ToList();
                Cache.Scans = ScanService.CheckLinks(scans, ExamInfo.CurrentSubject);

                SetIsBusy("Обновление порядка изображений...");
                await ScanService.UpdateScansAsync(ExamInfo.Station, ExamInfo.CurrentExam, ExamInfo.CurrentAuditory,
                    Cache.Scans);

                // The auditory is reloaded so the statistic panel shows the saved state.
                ExamInfo.CurrentAuditory =
                    await ExamService.GetAuditoryAsync(ExamInfo.CurrentExam.Id, ExamInfo.CurrentAuditory.Id);
                RefreshStatisticPanel();

                // Only the display names of images still in the list are refreshed. The list
                // itself is not rebuilt, so selection and scroll stay as they are.
                foreach (var image in Cache.Scans)
                {
                    var p =
                        ImageListViewModel.Images.FirstOrDefault(s => s.ScanKey == image.Id);
                    if (p != null) p.ImageName = ScanService.GetScanName(image, ExamInfo.CurrentSubject);
                }
                ReleaseIsBusy();
            }
            catch (Exception ex)
            {
                // ReleaseIsBusy here covers failures both before and after SetIsBusy.
                ReleaseIsBusy();
                ShowError(ex);
            }
        }
        #endregion

        #region Filtering

        /// <summary>
        /// Re-navigates the filter region on every call and passes the current auditory, subject
        /// and active filter. The panel therefore always reflects the latest values rather than
        /// keeping its own.
        /// </summary>
        private void RefreshStatisticPanel()
        {
            var parameters = new NavigationParameters { { "auditory", ExamInfo.CurrentAuditory }, { "subject", ExamInfo.CurrentSubject }, { "filter", Cache.ScanFilter } };
            _regionManager.RequestNavigate(Regions.FilterRegion, new Uri("StatisticPanelView", UriKind.RelativeOrAbsolute), Callback, parameters);
        }

        /// <summary>
        /// The navigation result is ignored.
        /// </summary>
        private void Callback(NavigationResult obj)
        {
        }

        private bool CanFiltering(Statistic arg)
        {
            return Cache.Scans?.Any() == true;
        }

        /// <summary>
        /// An async void wrapper so the RelayCommand can start the awaitable Filter.
        /// </summary>
        private async void Filtering(Statistic obj)
        {
            await Filter(obj);
        }

        /// <summary>
        /// Does nothing without a current auditory. The clear and the final assignment are both
        /// posted to the same context, so the old images go first and the filtered result appears
        /// last. The new ScanFilter is stored before the panel refresh, so the panel shows the
        /// chosen filter.
        /// </summary>
        private async Task Filter(Statistic obj)
        {
            if (ExamInfo.CurrentAuditory == null) return;
            _synchronization.Post(o =>
            {
                ImageListViewModel.Images?.Clear();
            }, null);
            SetIsBusy("Фильтрация изображений...");
            Cache.ScanFilter = obj;
            RefreshStatisticPanel();
            SetIsBusy("Обработка изображений...");
            // The cache builds the visible image items from its scans for the current subject and
            // auditory kind.
            var result = await Cache.Filtering(ExamInfo.CurrentSubject, ExamInfo.CurrentAuditory.IsStaff);

            _synchronization.Post(o =>
            {
                ImageListViewModel.Images = result;
            }, null);
            ReleaseIsBusy();
        }
        #endregion

        #region LinkBlanks

        private bool CanLinkBlanks()
        {
            return ImageListViewModel?.Images?.Any() == true;
        }

        /// <summary>
        /// Forces Sort with true, unlike the other call sites that pass IsFullSet. The panel and
        /// list are reloaded even when sorting fails.
        /// </summary>
        private async void LinkBlanks()
        {
            SetIsBusy("Упорядочиваем бланки...");
            try
            {
                ExamInfo.CurrentAuditory = await _scanManager.Sort(ExamInfo.Station, ExamInfo.CurrentExam, ExamInfo.CurrentAuditory, true);
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
            RefreshStatisticPanel();
            await ShowExistingScans();
        }
        #endregion



        #region Scan Process

        /// <summary>
        /// Only scans started by a ScanViewModel are handled, since StartScan passes this as
        /// sender. A cancelled or failed scan is reported, but processing continues so that any
        /// pages already scanned are still sorted and shown.
        /// </summary>
        private async void ScanProcessCompleted(object sender, ScanCompletedEventArgs e)
        {
            if (!(sender is ScanViewModel)) return;

            ScanLogger.Info($"ScanProcessCompleted HasError - {e.HasError}, IsCanceled - {e.IsCanceled}, Error: {e.Error}");
            if (e.IsCanceled || e.HasError)
            {
                ShowError(e.Error);
            }
            SetIsBusy("Сортировка изображений...");
            var formsMoved = false;
            try
            {
                // For a non-staff auditory, forms are first moved to the staff auditory, then the
                // rest is sorted and the statistics are rebuilt from the current auditory. The
                // auditory Sort returns is not kept here. A staff auditory is only reordered.
                if (!ExamInfo.CurrentAuditory.IsStaff)
                {
                    formsMoved = await ScanService.MoveFormsToStaffAsync(ExamInfo.Station, ExamInfo.CurrentExam, ExamInfo.CurrentAuditory);
                    await _scanManager.Sort(ExamInfo.Station, ExamInfo.CurrentExam, ExamInfo.CurrentAuditory, false);
                    ExamInfo.CurrentAuditory = await ScanService.UpdateStatisticAsync(ExamInfo.Station, ExamInfo.CurrentAuditory, ExamInfo.CurrentSubject);
                }
                else
                {
                    ExamInfo.CurrentAuditory = await ScanService.OrderScansAsync(ExamInfo.Station, ExamInfo.CurrentExam, ExamInfo.CurrentAuditory.Id, true);
                }
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
            // After a scan the list always opens unfiltered.
            Cache.ScanFilter = Statistic.All;
            await ShowExistingScans();

            // Both branches refresh the panel on the UI context. The message box appears only when
            // forms were actually moved.
            if (formsMoved)
            {
                _synchronization.Post(o =>
                {
                    RefreshStatisticPanel();

                    System.Windows.MessageBox.Show(
                        Application.Current.MainWindow,
                        "Формы ППЭ были перенесены в ШТАБ.",
                        "Сканирование",
                        MessageBoxButton.OK,
                        MessageBoxImage.Asterisk);
                }, null);

            }
            else
            {
                _synchronization.Post(o =>
                {
                    RefreshStatisticPanel();
                }, null);
            }
        }

        /// <summary>
        /// Called when the scanner stops delivering pages. It only relabels the busy indicator
        /// while ScanProcessCompleted does the post-processing.
        /// </summary>
        private void ScanningCompleted(object sender, EventArgs args)
        {
            if (!(sender is ScanViewModel)) return;
            SetIsBusy("Обработка изображений...");
        }
        #endregion

        #region SwitchToDetailCommand
        /// <summary>
        /// Enabled by any non-empty selection. The detail view is reached through MoveTo.
        /// </summary>
        private bool CanMoveToDetailView()
        {
            return ImageListViewModel.SelectedItems?.Count > 0;
        }

        private void MoveToDetailView()
        {
            MoveTo("DetailView");
        }
        #endregion

        #region EditAuditory
        private bool CanEditAuditory()
        {
            return ExamInfo.CurrentAuditory != null;
        }

        private async void EditAuditory()
        {
            await ChangeAuditoryInfo();
        }

        /// <summary>
        /// The dialog result is captured in the callback before its first await. Because ShowDialog
        /// is modal, result is known when it returns. The save in ChangeAuditoryInfoCallback can
        /// still be running after this method returns.
        /// </summary>
        private async Task<bool> ChangeAuditoryInfo()
        {
            var item = ExamInfo.CurrentAuditory;
            var auditories = await ExamService.GetAuditoriesAsync(ExamInfo.CurrentExam);
            // The dialog gets the codes of all of the exam's auditories along with the one being
            // edited.
            var codes = auditories.Select(a => a.Code).ToList();
            var parameters = new DialogParameters
            {
                {"examId", ExamInfo.CurrentExam.Id},
                {"subject", ExamInfo.CurrentSubject},
                {"auditory", item},
                {"auditories", codes }
            };
            var result = false;
            _dialogService.ShowDialog("AddEditAuditoryView", parameters, async (r) =>
            {
                result = r.Result == ButtonResult.OK;
                await ChangeAuditoryInfoCallback(r);
            });
            return result;
        }

        private async Task ChangeAuditoryInfoCallback(IDialogResult r)
        {
            if (r.Result != ButtonResult.OK) return;
            var auditory = r.Parameters.GetValue<Auditory>("auditory");
            // Every save through this dialog clears the auditory's export time before it is
            // written.
            auditory.ExportDateTime = null;
            ExamInfo.CurrentAuditory = await ExamService.AddOrUpdateAuditory(auditory);
            RefreshStatisticPanel();
        }

        #endregion

        #region CalibrateScanner
        private bool CanCalibrate()
        {
            return ExamInfo.CurrentExam != null && ExamInfo.CurrentAuditory != null;
        }

        /// <summary>
        /// Always tries the non-staff calibration sheet first. UpdateCalibrationState then
        /// recomputes ScannerCalibrated from CheckReadyForScan, overriding the value Calibrate set.
        /// </summary>
        private void Calibrate()
        {
            Calibrate(Scanner, false);
            UpdateCalibrationState();
        }

        /// <summary>
        /// Runs a test scan and returns true on success. An unfinished calibration sheet returns
        /// false silently. For the staff auditory, any error other than a wrong sheet is shown and
        /// returns false. Otherwise CalibrationView is opened, and OK retries with the staff sheet.
        /// Example: a non-staff auditory throws WrongCalibrationSheetException, the user presses
        /// OK, and Calibrate(scanner, true) succeeds, so the method returns true.
        /// </summary>
        private bool Calibrate(string scanner, bool useStaffCalibrationSheet)
        {
            try
            {
                var profileName = _scanManager.GetScannerProfileName(scanner, ExamInfo.CurrentExam, ExamInfo.CurrentAuditory);
                _scanManager.StartTestScan(ExamInfo.Station, ExamInfo.CurrentExam, ExamInfo.CurrentAuditory, scanner, profileName, useStaffCalibrationSheet);
                ScannerCalibrated = true;
                return true;
            }
            catch (Exception ex)
            {
                ScannerCalibrated = false;
                if (ex is CalibrationSheetNotCompletedException) return false;
                if (!(ex is WrongCalibrationSheetException) && ExamInfo.CurrentAuditory.Code == AuditoryCodes.Staff)
                {
                    ShowError(ex);
                    ScannerCalibrated = false;
                    return false;
                }

                var result = false;
                _dialogService.ShowDialog("CalibrationView", null, r =>
                {
                    if (r.Result != ButtonResult.OK)
                    {
                        ScannerCalibrated = false;
                        result = false;
                        return;
                    }

                    // The retry is recursive, so a failed retry can open the dialog again. The
                    // result is read after the modal dialog closes.
                    result = Calibrate(scanner, true);
                });
                return result;
            }
        }
        #endregion

        #region Change
        private bool CanChangeScanner()
        {
            return ExamInfo.CurrentExam != null && ExamInfo.CurrentAuditory != null;
        }

        private void ChangeScanner()
        {
            _dialogService.ShowDialog("SelectScannerView", null, ChangeScannerCallback);
        }

        private void ChangeScannerCallback(IDialogResult r)
        {
            if (r.Result != ButtonResult.OK) return;

            var scanner = r.Parameters.GetValue<string>("scanner");
            // Only a Twain provider must pass calibration before the new scanner is stored. Other
            // provider types save the choice directly.
            if (_scanManager.ProviderType != ScanProviderType.Twain || Calibrate(scanner, false))
            {
                ScanService.ChangeScanner(ExamInfo.CurrentExam.Id, scanner);
                // The name is read back from storage, not taken from the dialog value.
                Scanner = ScanService.GetScanner(ExamInfo.CurrentExam.Id);
            }
        }
        #endregion

        #region StartScan
        /// <summary>
        /// Requires an exam and an auditory. For Twain it also requires a completed calibration.
        /// </summary>
        private bool CanStartScan()
        {
            return (_scanManager.ProviderType != ScanProviderType.Twain || ScannerCalibrated) &&
                ExamInfo.CurrentExam != null && ExamInfo.CurrentAuditory != null;
        }

        private async void StartScan()
        {
            // The cache filter is reset before any check, even if the scan then does not start.
            Cache.ResetFilter();
            if (string.IsNullOrEmpty(Scanner))
            {
                ShowError("Сканер не выбран!", "Ошибка");
                return;
            }
            // An auditory not ready to scan first needs the user's confirmation and then a
            // successful OK in the auditory dialog. Either refusal stops the scan.
            if (ExamInfo.CurrentAuditory.ReadyToScan == false)
            {
                if (MessageBox.Show(Properties.Resources.ScanRequestOpenEditAuditoryDlg, "Сканирование", MessageBoxButton.YesNo, MessageBoxImage.Asterisk) != MessageBoxResult.Yes) return;
                if (!await ChangeAuditoryInfo()) return;
            }
            var profileName = _scanManager.GetScannerProfileName(Scanner, ExamInfo.CurrentExam, ExamInfo.CurrentAuditory);

            try
            {
                _scanManager.CheckReadyForScan(Scanner, profileName);
                SetIsBusy("Сканирование...");
                // This instance is passed as sender, which is what ScanningCompleted and
                // ScanProcessCompleted check. The busy state stays on until the completion flow's
                // reload releases it.
                _scanManager.StartScan(this, ExamInfo.CurrentExam, ExamInfo.CurrentAuditory, Scanner, profileName);
            }
            catch (Exception ex)
            {
                ReleaseIsBusy();
                ShowError(ex);
            }

        }
        #endregion

        #region Delete
        /// <summary>
        /// Any non-empty selection enables deletion.
        /// </summary>
        private bool CanDelete()
        {
            return ImageListViewModel?.SelectedItems?.OfType<ImageItemViewModel>().Any() == true;
        }

        /// <summary>
        /// Busy is set before the confirmation and released when the user declines. After deletion,
        /// non-staff auditories are re-sorted with IsFullSet and staff auditories are reordered,
        /// then the list is reloaded.
        /// </summary>
        private async void Delete()
        {
            SetIsBusy("Удаление изображений...");
            var auditory = ExamInfo.CurrentAuditory;
            var keys = ImageListViewModel.SelectedItems?.OfType<ImageItemViewModel>()?.Select(i => i.ScanKey)?.ToList();
            // keys comes from the selection that CanDelete required to be non-empty, and its count
            // is shown in the prompt.
            if (MessageBox.Show($"Будет удалено {keys.Count} изображений.\n\rВы действительно хотите удалить выбранные изображения?",
                "Удаление изображений",
                MessageBoxButton.YesNo,
                MessageBoxImage.Question) != MessageBoxResult.Yes)
            {
                ReleaseIsBusy();
                return;
            }
            auditory = await ScanService.DeleteAsync(ExamInfo.Station, ExamInfo.CurrentExam, auditory, keys);

            if (!auditory.IsStaff)
            {
                SetIsBusy("Сортировка изображений...");
                try
                {
                    ExamInfo.CurrentAuditory = await _scanManager.Sort(ExamInfo.Station, ExamInfo.CurrentExam, auditory, _statisticService.IsFullSet(auditory));
                }
                catch (Exception ex)
                {
                    ShowError(ex);
                }
            }
            else
            {
                ExamInfo.CurrentAuditory = await ScanService.OrderScansAsync(ExamInfo.Station, ExamInfo.CurrentExam, auditory.Id, true);
            }
            ReleaseIsBusy();
            RefreshStatisticPanel();
            await ShowExistingScans();
        }

        private bool CanSelectAll()
        {
            return ImageListViewModel?.Images?.Any() == true;
        }

        private void SelectAll()
        {
            ImageListViewModel.SelectAll();
        }
        #endregion

        #region Double

        /// <summary>
        /// Opens the detail view only while something is selected. The clicked item itself is not
        /// used.
        /// </summary>
        private void MouseDoubleClickHandler(ImageItemViewModel obj)
        {
            if (ImageListViewModel.SelectedItems?.Count > 0)
            {
                MoveTo("DetailView");
            }
        }
        #endregion



        #region SelectAuditory

        private void SelectAuditory()
        {
            _dialogService.ShowDialog("SelectAuditoryView", null, SelectAuditoryCallback);
        }

        /// <summary>
        /// OK loads the chosen auditory fresh from the service. Cancel reloads the current
        /// auditory, or the staff auditory when none is set. Either way the filter is reset and the
        /// scans reloaded, and the panel is refreshed in finally even after an error.
        /// </summary>
        private async void SelectAuditoryCallback(IDialogResult r)
        {
            try
            {
                if (r.Result == ButtonResult.OK)
                {
                    var auditory = r.Parameters.GetValue<Auditory>("auditory");
                    ExamInfo.CurrentAuditory = await ExamService.GetAuditoryAsync(ExamInfo.CurrentExam.Id, auditory.Id);
                }
                else
                {
                    if (ExamInfo.CurrentAuditory == null)
                        ExamInfo.CurrentAuditory =
                            await ExamService.GetAuditoryAsync(ExamInfo.CurrentExam.Id, AuditoryCodes.Staff);
                    else
                        ExamInfo.CurrentAuditory =
                            await ExamService.GetAuditoryAsync(ExamInfo.CurrentExam.Id, ExamInfo.CurrentAuditory.Id);

                }
                Cache.ScanFilter = Statistic.All;
                await ShowExistingScans();
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
            finally
            {
                RefreshStatisticPanel();
            }
        }

        #endregion

        #region Auditory Scans
        /// <summary>
        /// Clears the visible list through the context and the cached scans directly. It stops if
        /// there is no auditory. Otherwise it loads the auditory's scans, orders them by
        /// BlankNumber and shows them through Filter(Statistic.All). ReleaseIsBusy in finally also
        /// runs on the early return.
        /// </summary>
        private async Task ShowExistingScans()
        {
            try
            {
                _synchronization.Post(o =>
                {
                    ImageListViewModel.Images?.Clear();
                }, null);
                Cache.Scans?.Clear();
                if (ExamInfo.CurrentAuditory == null) return;

                SetIsBusy("Загрузка изображений...");
                var scans = await ScanService.GetAuditoryScansAsync(ExamInfo.CurrentAuditory.Id, false);
                // Cache.Scans is replaced with a new ordered list rather than filled in place.
                Cache.Scans = scans.OrderBy(s => s.BlankNumber).ToList();
                await Filter(Statistic.All);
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
        #endregion

        #region IWizardStep implementations
        /// <summary>
        /// The global commands and scan events registered here are removed in StepUnloaded. Loading
        /// the data is the last step.
        /// </summary>
        protected override async void StepLoaded()
        {
            base.StepLoaded();

            GlobalCommands.FilterScansCommand.RegisterCommand(_filterCommand);
            GlobalCommands.ShowHelpCommand.RegisterCommand(_helpCommand);

            _scanManager.OnScanningCompleted += ScanningCompleted;
            _scanManager.OnScanProcessCompleted += ScanProcessCompleted;

            await LoadData();
        }

        /// <summary>
        /// Reverses StepLoaded, so scan events arriving after the step is left do not reach this
        /// view model.
        /// </summary>
        protected override void StepUnloaded()
        {
            base.StepUnloaded();
            GlobalCommands.FilterScansCommand.UnregisterCommand(_filterCommand);
            GlobalCommands.ShowHelpCommand.UnregisterCommand(_helpCommand);

            _scanManager.OnScanningCompleted -= ScanningCompleted;
            _scanManager.OnScanProcessCompleted -= ScanProcessCompleted;
        }

        /// <summary>
        /// Reads the exam's scanner first. With no current auditory, an exam that has auditories
        /// opens the selection dialog, whose callback loads the scans, and this method returns
        /// early. Otherwise it falls back to the staff auditory. Calibration state, panel and scans
        /// are then refreshed in that order.
        /// </summary>
        private async Task LoadData()
        {
            SetIsBusy("Загрузка списка аудиторий...");
            try
            {
                Scanner = ScanService.GetScanner(ExamInfo.CurrentExam.Id);
                if (ExamInfo.CurrentAuditory == null)
                {
                    if (await ExamService.AuditoriesExists(ExamInfo.CurrentExam.Id))
                    {
                        ReleaseIsBusy();
                        SelectAuditory();
                        return;
                    }
                    ExamInfo.CurrentAuditory = await ExamService.GetAuditoryAsync(ExamInfo.CurrentExam.Id, AuditoryCodes.Staff);
                }
                UpdateCalibrationState();
                RefreshStatisticPanel();
                await ShowExistingScans();
                ReleaseIsBusy();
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

        /// <summary>
        /// Only an exam is required. The checks on scans and notifications happen in MoveNext.
        /// </summary>
        protected override bool CanMoveNext()
        {
            return ExamInfo.CurrentExam != null;
        }

        /// <summary>
        /// Leaving is blocked when the exam has no scans. Otherwise every auditory, sorted by
        /// AuditoryComparer, is checked for notifications. If any exist, the user must confirm in
        /// NotificationsView; cancelling reloads the current view and stays on the step. The cache
        /// is cleared only when moving on.
        /// </summary>
        protected override async void MoveNext()
        {
            var hasScans = await ExamService.HasScansAsync(ExamInfo.CurrentExam.Id);
            var collection =
                new Dictionary<Auditory, ObservableCollection<NotificationItem>>();

            var auditories = await ExamService.GetAuditoriesAsync(ExamInfo.CurrentExam);

            if (!hasScans)
            {
                System.Windows.MessageBox.Show("Нет отсканированных изображений!", "Экспорт", MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }
            auditories.Sort(new AuditoryComparer());
            foreach (var auditory in auditories)
            {
                // Statistics are recalculated only for an auditory whose Statistic.All is 0.
                // Example: an auditory stored with All = 0 is recomputed from its scans, while one
                // with a non-zero count is used as stored.
                var stat = auditory.Statistic.All == 0
                    ? await ScanService.UpdateStatisticAsync(ExamInfo.Station, auditory, ExamInfo.CurrentSubject)
                    : auditory;
                var notifications = _notificationService.GetNotifications(stat, ExamInfo.CurrentSubject).ToList();
                // Only auditories that produce notifications are put into the dialog.
                if (notifications.Any())
                    collection.Add(stat, new ObservableCollection<NotificationItem>(notifications));
            }
            if (collection.Any())
            {
                var parameters = new DialogParameters
                {
                    {"items", collection }
                };
                var canMoveNext = false;
                _dialogService.ShowDialog("NotificationsView", parameters, r =>
                {
                    // The dialog is modal, so canMoveNext is set before it is checked.
                    canMoveNext = r.Result == ButtonResult.OK;
                });
                if (!canMoveNext)
                {
                    RefreshStatisticPanel();
                    await ShowExistingScans();
                    return;
                }
            }
            Cache.Clear();
            base.MoveNext();
        }

        protected override void MovePrevious()
        {
            // Clears the shared cache so the previous step does not see this step's scans.
            Cache.Clear();
            base.MovePrevious();
        }
        #endregion

        #region Implementation of INavigationAware
        public void OnNavigatedTo(NavigationContext navigationContext)
        {
            // Each navigation into the view refreshes the statistic panel only. Scans are loaded
            // by StepLoaded.
            RefreshStatisticPanel();
        }

        public bool IsNavigationTarget(NavigationContext navigationContext)
        {
            return true;
        }

        public void OnNavigatedFrom(NavigationContext navigationContext)
        {
        }
        #endregion

    }
}

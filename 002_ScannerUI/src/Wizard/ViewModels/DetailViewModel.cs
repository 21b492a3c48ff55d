/*
 * Runs the organizer's detail step of the scanning wizard. A vertical thumbnail strip sits beside
 * one enlarged scan, which the user can zoom, fit, rotate, comment on or delete. LoadData fills
 * the strip from the shared ImageCache at preview size and restores the cache's selection. Each
 * selection change goes through SelectedImageChanged, which fetches the full image by scan key and
 * applies the detail size kept in CurrentDetailSize, so one zoom level carries across images.
 * Rotating, commenting and deleting call the scan service and then refresh the enlarged image; a
 * deletion also re-sorts the room's scans, refills the cache and reloads the step.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using AutoMapper;
using CommonServiceLocator;
using Kim.Common.Infrastructure.Enums;
using Prism.Services.Dialogs;
using Scanner.Engine.Core;
using Scanner.Engine.Dto;
using Scanner.Engine.ExamService;
using Scanner.Engine.Interfaces;
using Scanner.UI.Base;
using Scanner.UI.Controls.ViewModels;
using Scanner.UI.Core;
using Scanner.UI.Extensions;
using WpfUtils.Helpers;
using Scan = Scanner.Engine.Dto.Scan;
using Size = System.Drawing.Size;

namespace Scanner.UI.Wizard.ViewModels
{
    /// <summary>
    /// Wizard step that holds the enlarged image separately from the strip's thumbnails, so sizing
    /// it never changes the thumbnail sizes.
    /// </summary>
    class DetailViewModel: StepBaseViewModel
    {
        private readonly IScanService _scanService;
        private readonly IScanManager _scanManager;
        private readonly IStatisticService _statisticService;
        private readonly IDialogService _dialogService;
        /// <summary>
        /// Holds the image list and selection that LoadData shows; Delete refills it after a
        /// deletion.
        /// </summary>
        private readonly ImageCache _imageCache;
        private readonly ExamInfo _examInfo;
        private readonly IMapper _mapper;

        #region IStepView

        public override string StepName => "DetailView";
        public override StepType StepType => StepType.Organizator;
        public override string Title => "Подробный просмотр";
        public override string Description { get; }
        public override ExamState CurrentState => ExamState.OrganizatorDetail;
        public override bool IsBreadCrumbVisible => false;
        public override bool IsControlButtonVisible => false;
        public override bool IsDirectOnly => true;

        #endregion

        #region Свойства

        public double ImageRatio
        {
            get => GetValue(() => ImageRatio);
            set => SetValue(() => ImageRatio, value);
        }

        public PreviewButtonsViewModel PreviewButtonsViewModel { get; set; }

        public ImageListViewModel ImageListViewModel
        {
            get => GetValue(() => ImageListViewModel);
            set => SetValue(() => ImageListViewModel, value);
        }

        public ImageItemViewModel SelectedImage
        {
            get => GetValue(() => SelectedImage);
            set => SetValue(() => SelectedImage, value);
        }

        public ICommand MouseWheelCommand { get; set; }

        /// <summary>
        /// While this is true, MouseWheel returns without zooming.
        /// </summary>
        public bool ShowMagnifier
        {
            get => GetValue(() => ShowMagnifier);
            set
            {
                SetValue(() => ShowMagnifier, value);
                NotifyPropertyChanged(() => ShowMagnifier);
            }
        }

        #endregion

        #region Конструктор

        /// <summary>
        /// Wires the preview button bar: commands that make no sense on this step are hidden, and
        /// the rest are bound to this view model's handlers. Zoom, fit, rotate and wheel commands
        /// are enabled only while an enlarged image exists.
        /// </summary>
        public DetailViewModel
        (
            ImageListViewModel imageListView,
            IScanService scanService,
            IScanManager scanManager,
            IStatisticService statisticService,
            IDialogService dialogService,
            ImageCache imageCache,
            ExamInfo examInfo,
            IMapper mapper
        )
        {
            _scanService = scanService;
            _scanManager = scanManager;
            _statisticService = statisticService;
            _dialogService = dialogService;
            _imageCache = imageCache;
            _examInfo = examInfo;
            _mapper = mapper;
            ImageRatio = 1;

            // The wheel info is ignored by the can-execute check; only the selection matters.
            MouseWheelCommand = new RelayCommand<MyMouseWheelInfo>(MouseWheel, info => CanUseButtons());
                
            // The hidden commands and handlers below are set on the instance the service locator
            // returns.
            PreviewButtonsViewModel = ServiceLocator.Current.GetInstance<PreviewButtonsViewModel>();
            PreviewButtonsViewModel.HideCommand(PreviewButtonsViewModel.Commands.SwitchToDetail);
            PreviewButtonsViewModel.HideCommand(PreviewButtonsViewModel.Commands.SelectAll);
            PreviewButtonsViewModel.HideCommand(PreviewButtonsViewModel.Commands.Link);
            PreviewButtonsViewModel.HideCommand(PreviewButtonsViewModel.Commands.IgnoreNotifications);
            PreviewButtonsViewModel.HideCommand(PreviewButtonsViewModel.Commands.ChangeBlankType);
            PreviewButtonsViewModel.HideCommand(PreviewButtonsViewModel.Commands.SetCurrentSubject);
            PreviewButtonsViewModel.SwitchToPreviewCommand = new RelayCommand(ToPreview);
            PreviewButtonsViewModel.ZoomInCommand = new RelayCommand(ZoomIn, CanUseButtons);
            PreviewButtonsViewModel.ZoomOutCommand = new RelayCommand(ZoomOut, CanUseButtons);
            PreviewButtonsViewModel.FitToWidthCommand = new RelayCommand(FitToWidth, CanUseButtons);
            PreviewButtonsViewModel.FitToHeightCommand = new RelayCommand(FitToHeight, CanUseButtons);
            PreviewButtonsViewModel.RotateLeftCommand = new RelayCommand(RotateLeft, CanUseButtons);
            PreviewButtonsViewModel.RotateRightCommand = new RelayCommand(RotateRight, CanUseButtons);
            PreviewButtonsViewModel.DeleteCommand = new RelayCommand(Delete, CanDelete);
            PreviewButtonsViewModel.SetCommentCommand = new RelayCommand(SetComment, CanSetComment);

            ImageListViewModel = imageListView;
            ImageListViewModel.Orientation = Orientation.Vertical;
            // Every selection change in the strip is routed into SelectedImageChanged, which
            // rebuilds the enlarged image.
            ImageListViewModel.SelectedItemChangedCommand = new RelayCommand<ImageItemViewModel>(SelectedImageChanged);
        }

        #endregion

        #region Установка комментариев
        /// <summary>
        /// Enables the comment button when at least one selected thumbnail qualifies. A null list
        /// or selection gives false through the == true comparison. Example: a page flagged
        /// BadScanSequence | Ignored masks to BadScanSequence, which is non-zero and inside the
        /// mask, so it qualifies. A page flagged only Ignored masks to 0 and fails.
        /// </summary>
        private bool CanSetComment()
        {
            // A page qualifies only when its flags other than Ignored are non-empty and all fall
            // inside BadScanSequence. An Ignored mark alone neither qualifies nor disqualifies a
            // page.
            var badFormat = BadFormatType.BadScanSequence;
            
            return ImageListViewModel?.SelectedItems?.OfType<ImageItemViewModel>()
                .Any(s => (s.BadFormat & ~BadFormatType.Ignored) != 0
                          && badFormat.HasFlag(s.BadFormat & ~BadFormatType.Ignored)) == true;
        }

        /// <summary>
        /// Opens the comment dialog. It is prefilled with the focused item's Attention text and
        /// carries the keys of every selected thumbnail. The dialog's answer is handled in
        /// SetCommentCallback. Without any selected keys, nothing happens.
        /// </summary>
        private void SetComment()
        {
            var image = ImageListViewModel.SelectedItem;
            var keys = ImageListViewModel?.SelectedItems?.OfType<ImageItemViewModel>()
                .Select(i => i.ScanKey).ToList();

            if (keys?.Any() != true)
            {
                return;
            }

            var param = new DialogParameters
            {
                { "comment", image.Attention},
                { "keys", keys }
            };
        
            _dialogService.ShowDialog("SetCommentView", param, SetCommentCallback);
            // Reloads the enlarged image for the item that was focused when the dialog was opened.
            SelectedImageChanged(image);
        }

        /// <summary>
        /// Anything other than OK discards the dialog. Otherwise the comment is stored for all
        /// returned keys, and the thumbnail of the first key is rebuilt from the stored scan and
        /// put back at the same position in the strip.
        /// </summary>
        private async void SetCommentCallback(IDialogResult result)
        {
            if (result.Result != ButtonResult.OK)
            {
                return;
            }

            var comment = result.Parameters.GetValue<string>("comment");
            var keys = result.Parameters.GetValue<List<Guid>>("keys");

            await _scanService.SetCommentAsync(ExamInfo.Station, ExamInfo.CurrentAuditory, 
                ExamInfo.CurrentSubject, keys, comment);

            // Only the first key is fetched again and replaced; the other commented pages keep
            // their current thumbnail objects.
            var selectedId = keys.First();
            var im = ImageListViewModel.Images.First(i => i.ScanKey == selectedId);
            var index = ImageListViewModel.Images.IndexOf(im);
            var scan = await _scanService.GetScanAsync(selectedId);
            var newImage = _mapper.Map<ImageItemViewModel>(scan);

            // The rebuilt item gets preview size and the scan's stored rotation, matching what
            // LoadData gives the other thumbnails.
            newImage.Height = ScanConstants.PreviewSize.Height;
            newImage.Width = ScanConstants.PreviewSize.Width;
            newImage.Data = scan.Image.Data.BytesToBitmapImage(scan.Image.CurrentRotation);
            newImage.ImageName = _scanService.GetScanName(scan, ExamInfo.CurrentSubject);

            ImageListViewModel.Images[index] = newImage;
            // The strip drops the selection of a replaced item: the new one is selected again.
            ImageListViewModel.SelectedItem = newImage;

            SelectedImageChanged(newImage);
        }

        #endregion

        #region Галерея изображений

        /// <summary>
        /// Leaves this step for the scan view; Delete also calls this when no pages remain.
        /// </summary>
        private void ToPreview()
        {
            MoveTo("ScanView");
        }

        private bool CanDelete()
        {
            return SelectedImage != null;
        }

        /// <summary>
        /// Deletes the enlarged page after a Yes/No confirmation. The busy indicator is raised
        /// before the question and released if the user declines. Non-staff rooms are then
        /// re-sorted by the scan manager, and a sorting error is shown without stopping the flow.
        /// Staff rooms are only reordered. The room, the cache and the step are then reloaded.
        /// </summary>
        private async void Delete()
        {
            SetIsBusy("Удаление изображений...");
            // The position is captured before anything changes, so that a neighbouring page can be
            // selected once the list has been rebuilt.
            var index = ImageListViewModel.Images.IndexOf(ImageListViewModel.SelectedItem);

            if (MessageBox.Show("Удалить изображение?", "Удаление изображений", MessageBoxButton.YesNo, MessageBoxImage.Question) != MessageBoxResult.Yes)
            {
                ReleaseIsBusy();
                return;
            }

            // The key comes from SelectedImage, the enlarged copy built in SelectedImageChanged,
            // which carries the focused thumbnail's ScanKey.
            await _scanService.DeleteAsync(_examInfo.Station, _examInfo.CurrentExam, _examInfo.CurrentAuditory, SelectedImage.ScanKey);

            if (!_examInfo.CurrentAuditory.IsStaff)
            {
                SetIsBusy("Сортировка изображений...");
                try
                {
                    await _scanManager.Sort(_examInfo.Station, _examInfo.CurrentExam, _examInfo.CurrentAuditory,
                        _statisticService.IsFullSet(_examInfo.CurrentAuditory));
                }
                catch (Exception e)
                {
                    ShowError(e);
                }
            }
            else
            {
                await _scanService.OrderScansAsync(_examInfo.Station, _examInfo.CurrentExam, _examInfo.CurrentAuditory.Id, true);
            }
            
            // The room is fetched again so its statistics reflect the deletion; the shared
            // ExamInfo then holds the new object.
            _examInfo.CurrentAuditory = await ExamService.GetAuditoryAsync(_examInfo.CurrentExam.Id, _examInfo.CurrentAuditory.Id);

            // When the refreshed statistics count no scans at all, there is nothing left to show
            // here.
            if (_examInfo.CurrentAuditory.Statistic.All == 0) 
            {
                ReleaseIsBusy();
                ToPreview();
                return;
            }

            var scans = await _scanService.GetAuditoryScansAsync(_examInfo.CurrentAuditory.Id);
            // The cache is refilled ordered by BlankNumber, and Filtering then builds the images
            // for the current subject. This filtered list can be shorter than the room's scans,
            // which is why the index is checked next.
            _imageCache.Scans = scans.OrderBy(s => s.BlankNumber).ToList();
            await _imageCache.Filtering(_examInfo.CurrentSubject, _examInfo.CurrentAuditory.IsStaff);

            // This handles deleting the last page. Example: with 5 images, deleting index 4 leaves
            // 4, so index becomes 3. With no page left in the filtered list, the wizard goes back
            // to the scan view.
            if (_imageCache.Images.Count <= index)
            {
                index = _imageCache.Images.Count - 1;
            }
            if (index < 0)
            {
                ReleaseIsBusy();
                ToPreview();
                return;
            }

            // The neighbour is chosen in the cache; LoadData then pushes it into the strip and
            // into the enlarged view.
            _imageCache.SelectedItem = _imageCache.Images.ElementAt(index);
            
            ReleaseIsBusy();
            await LoadData();
        }

        /// <summary>
        /// Sends the current rotation with the scan key and receives new bytes and a new rotation.
        /// The thumbnail shows the returned bitmap, and SelectedImageChanged fetches the full image
        /// again so the enlarged view shows the new rotation at the kept size.
        /// </summary>
        private async void RotateLeft()
        {
            var item = ImageListViewModel.SelectedItem;
            var index = ImageListViewModel.Images.IndexOf(item);
            var arg = new ImageRotationArg {CurrentRotation = item.CurrentRotation, ImageId = item.ScanKey};
            var rotateResult = await _scanService.RotateImageLeftAsync(arg);
            var bi = rotateResult.Image.BytesToBitmapImage(rotateResult.CurrentRotation);
            ImageListViewModel.Images[index].Data = bi;
            ImageListViewModel.Images[index].CurrentRotation = rotateResult.CurrentRotation;
            item.Data = bi;
            item.CurrentRotation = rotateResult.CurrentRotation;
            SelectedImageChanged(item);
        }

        /// <summary>
        /// Same flow as RotateLeft, using the right-rotation call.
        /// </summary>
        private async void RotateRight()
        {
            var item = ImageListViewModel.SelectedItem;
            var index = ImageListViewModel.Images.IndexOf(item);
            var arg = new ImageRotationArg {CurrentRotation = item.CurrentRotation, ImageId = item.ScanKey};
            var rotateResult = await _scanService.RotateImageRightAsync(arg);
            var bi = rotateResult.Image.BytesToBitmapImage(rotateResult.CurrentRotation);
            ImageListViewModel.Images[index].Data = bi;
            ImageListViewModel.Images[index].CurrentRotation = rotateResult.CurrentRotation;
            item.Data = bi;
            item.CurrentRotation = rotateResult.CurrentRotation;
            SelectedImageChanged(item);
        }

        /// <summary>
        /// Scales the image so its height fills the container minus a 10-pixel margin, keeping the
        /// aspect ratio. The result is stored in CurrentDetailSize, so later images open at the
        /// same size. Example: a 2000x3000 bitmap in a container 610 high gives a target of 600 and
        /// a factor of 0.2, so the size is 400x600.
        /// </summary>
        private void FitToHeight()
        {
            var newHeight = PreviewButtonsViewModel.ImageContainerActualHeight - 10;
            var koef = Koef(SelectedImage.Data.Height, newHeight);
            ImageCache.CurrentDetailSize =
                new Size((int)(SelectedImage.Data.Width * koef), (int) (SelectedImage.Data.Height * koef));
            SelectedImage.Height = ImageCache.CurrentDetailSize.Height;
            SelectedImage.Width = ImageCache.CurrentDetailSize.Width;
            NotifyPropertyChanged(() => SelectedImage);
        }

        /// <summary>
        /// Same approach as FitToHeight, but with the width and a 20-pixel margin. Example: a
        /// 1000x1400 bitmap in a container 820 wide gives a target of 800 and a factor of 0.8, so
        /// the size is 800x1120.
        /// </summary>
        private void FitToWidth()
        {
            var newWidth = PreviewButtonsViewModel.ImageContainerActualWidth - 20;
            var koef = Koef(SelectedImage.Data.Width, newWidth);
            ImageCache.CurrentDetailSize =
                new Size((int)(SelectedImage.Data.Width * koef), (int)(SelectedImage.Data.Height * koef));
            SelectedImage.Height = ImageCache.CurrentDetailSize.Height;
            SelectedImage.Width = ImageCache.CurrentDetailSize.Width;
            NotifyPropertyChanged(() => SelectedImage);
        }

        /// <summary>
        /// Steps down from the stored detail size rather than from the bitmap, so zooming continues
        /// from the last fit or zoom.
        /// </summary>
        private void ZoomOut()
        {
            ImageCache.CurrentDetailSize = ScanService.ZoomOut(ImageCache.CurrentDetailSize);
            SelectedImage.Height = ImageCache.CurrentDetailSize.Height;
            SelectedImage.Width = ImageCache.CurrentDetailSize.Width;
            NotifyPropertyChanged(() => SelectedImage);
        }

        /// <summary>
        /// Steps up from the stored detail size; the step itself is decided by ScanService.ZoomIn.
        /// </summary>
        private void ZoomIn()
        {
            ImageCache.CurrentDetailSize = ScanService.ZoomIn(ImageCache.CurrentDetailSize);
            SelectedImage.Height = ImageCache.CurrentDetailSize.Height;
            SelectedImage.Width = ImageCache.CurrentDetailSize.Width;
            NotifyPropertyChanged(() => SelectedImage);
        }

        private bool CanUseButtons()
        {
            return SelectedImage != null;
        }

        /// <summary>
        /// A positive delta zooms in, and a zero or negative delta zooms out.
        /// </summary>
        private void MouseWheel(MyMouseWheelInfo obj)
        {
            if (ShowMagnifier)
            {
                return;
            }

            if (obj.Delta > 0)
            {
                ZoomIn();
            }
            else
            {
                ZoomOut();
            }

            NotifyPropertyChanged(() => SelectedImage);
        }

        /// <summary>
        /// A null selection clears the enlarged image. Otherwise a separate item is built from the
        /// full image fetched by key, with its rotation applied. The name is copied from the
        /// thumbnail, and then the shared detail size is applied.
        /// </summary>
        private async void SelectedImageChanged(ImageItemViewModel obj)
        {
            if (obj == null)
            {
                SelectedImage = null;
                return;
            }

            SetIsBusy("Обновление изображения...");
            var image = await _scanService.GetImageAsync(obj.ScanKey);
            var newItem = new ImageItemViewModel
            {
                ScanKey = obj.ScanKey,
                Data = image.Data.BytesToBitmapImage(image.CurrentRotation, true),
                ImageName = obj.ImageName,
            };

            SelectedImage = newItem;
            ReleaseIsBusy();

            SetImageSize();
        }

        /// <summary>
        /// An empty Size (0x0) means no zoom or fit has happened yet, so the image is fitted to
        /// height. Otherwise the stored size is reused as is, even when the new image has a
        /// different aspect ratio.
        /// </summary>
        private void SetImageSize()
        {
            if (ImageCache.CurrentDetailSize != new Size())
            {
                SelectedImage.Height = ImageCache.CurrentDetailSize.Height;
                SelectedImage.Width = ImageCache.CurrentDetailSize.Width;
                NotifyPropertyChanged(() => SelectedImage);
            }
            else
            {
                FitToHeight();
            }
        }

        #endregion

        #region Загрузка данных

        /// <summary>
        /// The base step setup runs first, then the cached images are loaded into the strip.
        /// </summary>
        protected override async void StepLoaded()
        {
            base.StepLoaded();
            await LoadData();
        }

        /// <summary>
        /// Resets every cached image to preview size in parallel on a worker thread before handing
        /// the list to the strip. A null list clears the strip. With no cached selection, the strip
        /// is shown with nothing enlarged.
        /// </summary>
        private async Task LoadData()
        {
            if (_imageCache.Images != null)
            {
                await Task.Factory.StartNew(() =>
                {
                    Parallel.ForEach(_imageCache.Images, i =>
                    {
                        i.Height = ScanConstants.PreviewSize.Height;
                        i.Width = ScanConstants.PreviewSize.Width;
                    });
                });

                ImageListViewModel.Images = _imageCache.Images;

                if (_imageCache.SelectedItem == null)
                {
                    return;
                }
                ImageListViewModel.SelectedItem = _imageCache.SelectedItem;
                SelectedImageChanged(_imageCache.SelectedItem);
            }
            else
            {
                ImageListViewModel.Images = null;
            }
        }

        #endregion

        #region Служебные

        /// <summary>
        /// Returns the factor that scales oldVal to newVal, for example 600 / 3000 = 0.2. This is
        /// double division, so a zero bitmap dimension gives infinity rather than an exception.
        /// </summary>
        private double Koef(double oldVal, double newVal)
        {
            return newVal / oldVal;
        }

        #endregion
    }
}

/*
 * Keeps the scans loaded for the current view, the active statistic filter and the preview items
 * built from them. Filtering first runs the statistic service over Scans with ScanFilter on the
 * calling thread. A worker task then maps the matching scans to ImageItemViewModel and fills each
 * item's name, bitmap and preview size in parallel, after which Images is replaced. Preview size,
 * detail size and Filters are static, so every instance shares them.
 */
using AutoMapper;
using Scanner.Engine.Core;
using Scanner.Engine.Dto;
using Scanner.Engine.Interfaces;
using Scanner.UI.Controls.ViewModels;
using Scanner.UI.Extensions;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using UI.Helpers;

namespace Scanner.UI.Core
{
    public class ImageCache : PropertyChangedNotification
    {
        private static Size _currentDetailSize;

        private readonly IMapper _mapper;

        private readonly IStatisticService _statisticService;

        private readonly IScanService _scanService;

        public ImageCache(IStatisticService statisticService, IScanService scanService, IMapper mapper)
        {
            _statisticService = statisticService;
            _scanService = scanService;
            _mapper = mapper;
        }

        public Statistic ScanFilter
        {
            get => GetValue<Statistic>(() => ScanFilter);
            set => SetValue(() => ScanFilter, value);
        }

        public ObservableCollection<ImageItemViewModel> Images
        {
            get => GetValue<ObservableCollection<ImageItemViewModel>>(() => Images);
            set => SetValue(() => Images, value);
        }

        public List<Scan> Scans
        {
            get => GetValue<List<Scan>>(() => Scans);
            set => SetValue(() => Scans, value);
        }

        public ImageItemViewModel SelectedItem
        {
            get => GetValue<ImageItemViewModel>(() => SelectedItem);
            set => SetValue(() => SelectedItem, value);
        }

        /// <summary>
        /// Static, so changing it affects every later Filtering call; Clear puts it back to
        /// ScanConstants.PreviewSize.
        /// </summary>
        public static Size CurrentPreviewSize { get; set; } = ScanConstants.PreviewSize;

        public static Size CurrentDetailSize { get => _currentDetailSize; set => _currentDetailSize = value; }

        public static Dictionary<string, Statistic> Filters { get; set; }

        /// <summary>
        /// ScanFilter is left as it is here; only ResetFilter sets it back to Statistic.Total.
        /// </summary>
        public void Clear()
        {
            SelectedItem = null;
            Scans = null;
            Images = null;
            CurrentPreviewSize = ScanConstants.PreviewSize;
        }

        public async Task<ObservableCollection<ImageItemViewModel>> Filtering(Subject subject, bool isStaff)
        {
            var filtered = _statisticService.Calculate(Scans, ScanFilter, subject, isStaff);

            var list = await Task.Factory.StartNew(() =>
            {
                var images = _mapper.Map<List<ImageItemViewModel>>(filtered);
                Parallel.ForEach(images, item =>
                {
                    // Items are matched to their scans by comparing ScanKey with scan Id, and
                    // First throws if none matches. Each parallel iteration writes only to its own
                    // item.
                    var scan = filtered.First(i => i.Id == item.ScanKey);
                    item.ImageName = _scanService.GetScanName(scan, subject);
                    // The bitmap is decoded with the item's CurrentRotation as set by the mapping.
                    item.Data = scan.Image.Data.BytesToBitmapImage(item.CurrentRotation);
                    item.Height = CurrentPreviewSize.Height;
                    item.Width = CurrentPreviewSize.Width;
                });

                return images;
            });
            // Images is replaced with a new collection rather than changed in place, so bindings
            // get a single notification.
            Images = new ObservableCollection<ImageItemViewModel>(list);
            return Images;
        }

        public void ResetFilter()
        {
            ScanFilter = Statistic.Total;
        }
    }
}

/*
 * Bindable model of one scanned page in the image list: scan key, image data, size, rotation,
 * blank type and subtype, subject code and a bad-format flag set. It implements IDragable so a
 * page can be dragged within the list, with removal delegated to the shared list instance.
 * IsAllowedForSubject checks its blank type against the blanks that a subject's blank set permits.
 */
using System;
using System.Windows.Media;
using Kim.Common.Infrastructure.Enums;
using Scanner.Engine.Dto;
using Scanner.Engine.Extensions;
using UI.Helpers;
using WpfUtils.Behaviors;

namespace Scanner.UI.Controls.ViewModels
{
    public class ImageItemViewModel : PropertyChangedNotification, IDragable
    {
        public Guid ScanKey
        {
            get => GetValue(() => ScanKey);
            set => SetValue(() => ScanKey, value);
        }

        public string ImageName
        {
            get => GetValue(() => ImageName);
            set => SetValue(() => ImageName, value);
        }

        public ImageSource Data
        {
            get => GetValue(() => Data);
            set => SetValue(() => Data, value);
        }

        public int Height
        {
            get => GetValue(() => Height);
            set => SetValue(() => Height, value);
        }

        public int Width
        {
            get => GetValue(() => Width);
            set => SetValue(() => Width, value);
        }

        public int CurrentRotation
        {
            get => GetValue(() => CurrentRotation);
            set => SetValue(() => CurrentRotation, value);
        }

        public BlankBarcodeType BlankType
        {
            get => GetValue(() => BlankType);
            set => SetValue(() => BlankType, value);
        }

        public FormStationCodes BlankSubType
        {
            get => GetValue(() => BlankSubType);
            set => SetValue(() => BlankSubType, value);
        }

        public int SubjectCode
        {
            get => GetValue(() => SubjectCode);
            set => SetValue(() => SubjectCode, value);
        }

        public BadFormatType BadFormat
        {
            get => GetValue(() => BadFormat);
            set
            {
                SetValue(() => BadFormat, value);
                // HasBadFormat is computed from BadFormat, so its change has to be raised here or
                // bound views would keep showing the old value.
                NotifyPropertyChanged(() => HasBadFormat);
            }
        }

        public string Attention
        {
            get => GetValue(() => Attention);
            set => SetValue(() => Attention, value);
        }

        public bool? HasComment
        {
            get => GetValue(() => HasComment);
            set => SetValue(() => HasComment, value);
        }

        /// <summary>
        /// Clears the ModelerChangedBitmap and NotProcessed bits before comparing with Norm, so
        /// those two flags alone never mark a page as badly formatted, while any other bit that
        /// differs from Norm does.
        /// </summary>
        public bool HasBadFormat => (BadFormat & ~BadFormatType.ModelerChangedBitmap & ~BadFormatType.NotProcessed) !=
                                    BadFormatType.Norm;

        /// <summary>
        /// Tells drop targets which item type this drag carries; ImageListViewModel reports the
        /// same type, which lets an item be dropped into the list.
        /// </summary>
        public Type DataType => typeof(ImageItemViewModel);

        public void Remove(object i)
        {
            // Delegates to the list resolved through ImageListViewModel.Instance; because of the
            // as cast, an argument of another type arrives there as null.
            ImageListViewModel.Instance().Remove(i as ImageItemViewModel);
        }

        public bool IsAllowedForSubject(Subject subject)
        {
            // GetAllowedBlanks yields a flag set; HasFlag is true only when every bit of BlankType
            // is contained in it.
            return subject.BlankSetType.GetAllowedBlanks().HasFlag(BlankType);
        }
    }
}

using System;
using System.Drawing;
using Scanner.Engine.Core;

namespace Scanner.Engine.Dto.Thumbnails.Generator
{
    /// <summary>
    /// The size of a thumbnail zoomed in or out.
    /// </summary>
    public static class ThumbnailSize
    {
        /// <summary>
        /// A quarter larger, up to the given size.
        /// </summary>
        public static Size Larger(Size current, Size max)
        {
            var size = new Size(current.Width * 5 / 4, current.Height * 5 / 4);
            return max.IsEmpty ? size : new Size(Math.Min(size.Width, max.Width), Math.Min(size.Height, max.Height));
        }

        /// <summary>
        /// A fifth smaller, down to the given size or the smallest thumbnail.
        /// </summary>
        public static Size Smaller(Size current, Size min)
        {
            min = min.IsEmpty ? ScanConstants.PreviewSize : min;
            return new Size(Math.Max(current.Width * 4 / 5, min.Width), Math.Max(current.Height * 4 / 5, min.Height));
        }
    }
}

/*
 * Writes scans as one multipage TIFF: each image is decoded from its bytes, locked as 24-bit
 * pixels and written row by row, then closed as its own page directory.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Runtime.InteropServices;
using BitMiracle.LibTiff.Classic;
using Scanner.Engine.Dto;

namespace Scanner.Engine.Core.PackageContent
{
    /// <summary>
    /// The test-scan package: the scans' images as the pages of one TIFF.
    /// </summary>
    public static class TestScanPackage
    {
        /// <summary>
        /// Writes the scans' images as the pages of one TIFF (RGB, LZW).
        /// </summary>
        public static void Write(string file, string description, List<Scan> scans)
        {
            using (var tiff = Tiff.Open(file, "w"))
            {
                // Pages count from 0, and PAGENUMBER stores the page and the total, so the third
                // of five scans is page 2 of 5.
                for (var page = 0; page < scans.Count; page++)
                using (var image = new Bitmap(new MemoryStream(scans[page].Image.Data)))
                {
                    tiff.SetField(TiffTag.IMAGEWIDTH, image.Width);
                    tiff.SetField(TiffTag.IMAGELENGTH, image.Height);
                    tiff.SetField(TiffTag.SAMPLESPERPIXEL, 3);
                    tiff.SetField(TiffTag.BITSPERSAMPLE, 8);
                    tiff.SetField(TiffTag.PHOTOMETRIC, Photometric.RGB);
                    tiff.SetField(TiffTag.PLANARCONFIG, PlanarConfig.CONTIG);
                    tiff.SetField(TiffTag.COMPRESSION, Compression.LZW);
                    // One strip holds the whole image, so each page is a single LZW-compressed
                    // strip.
                    tiff.SetField(TiffTag.ROWSPERSTRIP, image.Height);
                    tiff.SetField(TiffTag.SUBFILETYPE, FileType.PAGE);
                    tiff.SetField(TiffTag.PAGENUMBER, page, scans.Count);
                    tiff.SetField(TiffTag.IMAGEDESCRIPTION, description);
                    // Format24bppRgb converts any decoded format to 3 bytes a pixel, stored B,G,R.
                    var bits = image.LockBits(new Rectangle(0, 0, image.Width, image.Height), ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb);
                    var row = new byte[image.Width * 3];
                    for (var y = 0; y < image.Height; y++)
                    {
                        // Rows may be padded, so each starts at Scan0 plus y times Stride, and
                        // only Width*3 bytes are taken.
                        Marshal.Copy(bits.Scan0 + y * bits.Stride, row, 0, row.Length);
                        // Swapping each pixel's first and third byte turns B,G,R into the R,G,B
                        // that Photometric.RGB declares.
                        for (var x = 0; x < row.Length; x += 3)
                        {
                            var blue = row[x];
                            row[x] = row[x + 2];
                            row[x + 2] = blue;
                        }
                        tiff.WriteScanline(row, y);
                    }
                    image.UnlockBits(bits);
                    // Closing the directory ends this page, so the next tags start a new one.
                    tiff.WriteDirectory();
                }
            }
        }
    }
}

/*
 * Resizes System.Drawing images into new 24-bit RGB bitmaps using high-quality bicubic
 * interpolation, copying the source's DPI. ScaleToFixedSize fits the whole source inside the
 * target box, keeps its aspect ratio, and centres it on white. ScaleByPercent scales both sides by
 * the same factor. Each call returns a new Bitmap that the caller must dispose.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;

namespace UCommon.UGraphics
{
    public static class UImage
    {
        public static Image ScaleToFixedSize(System.Drawing.Image imgPhoto, int targetWidth, int targetHeight)
        {
            int sourceWidth = imgPhoto.Width;
            int sourceHeight = imgPhoto.Height;

            int destX = 0;
            int destY = 0;

            float nPercent = 0;
            float nPercentW = 0;
            float nPercentH = 0;

            nPercentW = ((float)targetWidth / (float)sourceWidth);
            nPercentH = ((float)targetHeight / (float)sourceHeight);

            // The smaller ratio wins, so the whole image fits. For example, 400x200 into 100x100
            // gives W 0.25 and H 0.5, so nPercent is 0.25 and destY is (100-50)/2 = 25, drawing
            // 100x50 at (0,25).
            if (nPercentH < nPercentW)
            {
                nPercent = nPercentH;
                // Convert.ToInt16 rounds to the nearest integer, with ties to even, and overflows
                // for offsets above 32767.
                destX = System.Convert.ToInt16((targetWidth -
                                                  (sourceWidth * nPercent)) / 2);
            }
            else
            {
                nPercent = nPercentW;
                destY = System.Convert.ToInt16((targetHeight -
                                                      (sourceHeight * nPercent)) / 2);
            }

            int destWidth = (int)(sourceWidth * nPercent);
            int destHeight = (int)(sourceHeight * nPercent);

            System.Drawing.Bitmap bmPhoto = new System.Drawing.Bitmap(targetWidth, targetHeight,
                                          PixelFormat.Format24bppRgb);
            bmPhoto.SetResolution(imgPhoto.HorizontalResolution,
                                         imgPhoto.VerticalResolution);

            using (var grPhoto = Graphics.FromImage(bmPhoto))
            {
                // White fills the bands on the sides the scaled image does not cover.
                grPhoto.Clear(Color.White);
                grPhoto.InterpolationMode = InterpolationMode.HighQualityBicubic;
                grPhoto.DrawImage(imgPhoto,
                    new Rectangle(destX, destY, destWidth, destHeight),
                    new Rectangle(0, 0, sourceWidth, sourceHeight),
                    GraphicsUnit.Pixel);
            }

            return bmPhoto;
        }

        public static Image ScaleByPercent(Image imgPhoto, int percent)
        {

            // For example, 50 on a 640x480 image gives 320x240. Sizes are truncated, so a percent
            // small enough to give a zero side makes the Bitmap constructor throw.
            float nPercent = ((float)percent / (float)100);

            int sourceWidth = imgPhoto.Width;
            int sourceHeight = imgPhoto.Height;
            int destWidth = (int)(sourceWidth * nPercent);
            int destHeight = (int)(sourceHeight * nPercent);

            System.Drawing.Bitmap bmPhoto = new System.Drawing.Bitmap(destWidth, destHeight,
                                             PixelFormat.Format24bppRgb);
            bmPhoto.SetResolution(imgPhoto.HorizontalResolution,
                                            imgPhoto.VerticalResolution);

            using (Graphics grPhoto = Graphics.FromImage(bmPhoto))
            {
                grPhoto.InterpolationMode =
                        InterpolationMode.HighQualityBicubic;

                grPhoto.DrawImage(imgPhoto,
                    new Rectangle(0, 0, destWidth, destHeight),
                    new Rectangle(0, 0, sourceWidth, sourceHeight),
                    GraphicsUnit.Pixel);
            }

            return bmPhoto;
        }
    }
}

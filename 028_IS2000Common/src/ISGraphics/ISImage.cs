/*
 * Resizes System.Drawing images into new 24-bit RGB bitmaps that keep the source resolution.
 * ScaleToFixedSize letterboxes the picture into an exact target size on a white background.
 * ScaleByPercent scales both sides by the same factor.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;

namespace IS2000Common.ISGraphics
{
    public static class ISImage
    {
        public static Image ScaleToFixedSize(Image imgPhoto, int targetWidth, int targetHeight)
        {
            int sourceWidth = imgPhoto.Width;
            int sourceHeight = imgPhoto.Height;
            int sourceX = 0;
            int sourceY = 0;
            float nPercent = 0;
            float nPercentW = 0;
            float nPercentH = 0;

            nPercentW = ((float)targetWidth / (float)sourceWidth);
            nPercentH = ((float)targetHeight / (float)sourceHeight);

            // Uses the smaller ratio so the whole image fits, then centres it along the other
            // axis. Example: a 400x200 image into 100x100 gives width ratio 0.25 and height ratio
            // 0.5. The width ratio is used, so it is drawn at 100x50 with a vertical offset of
            // (100 - 50) / 2 = 25.
            if (nPercentH < nPercentW)
            {
                nPercent = nPercentH;
                // sourceX and sourceY are the offsets of the drawn image inside the destination
                // bitmap. Convert.ToInt16 rounds to the nearest even number and throws
                // OverflowException outside the Int16 range.
                sourceX = System.Convert.ToInt16((targetWidth - (sourceWidth * nPercent)) / 2);
            }
            else
            {
                nPercent = nPercentW;
                sourceY = System.Convert.ToInt16((targetHeight - (sourceHeight * nPercent)) / 2);
            }

            int destWidth = (int)(sourceWidth * nPercent);
            int destHeight = (int)(sourceHeight * nPercent);

            Bitmap bmPhoto = new Bitmap(targetWidth, targetHeight, PixelFormat.Format24bppRgb);
            bmPhoto.SetResolution(imgPhoto.HorizontalResolution,imgPhoto.VerticalResolution);

            using (var grPhoto = Graphics.FromImage(bmPhoto))
            {
                // Fills the bitmap white first, so the bands left by the letterbox offsets are
                // white.
                grPhoto.Clear(Color.White);
                grPhoto.InterpolationMode = InterpolationMode.HighQualityBicubic;
                grPhoto.DrawImage(imgPhoto,new Rectangle(sourceX,sourceY,destWidth, destHeight),new Rectangle(0, 0, sourceWidth, sourceHeight),GraphicsUnit.Pixel);
            }            

            return bmPhoto;
        }

        public static Image ScaleByPercent(Image imgPhoto, int percent)
        {
            // Example: 50 on a 640x480 image gives 320x240. Sizes are truncated, and a size that
            // truncates to 0 makes the Bitmap constructor throw ArgumentException.
            float nPercent = percent / 100f;

            int sourceWidth = imgPhoto.Width;
            int sourceHeight = imgPhoto.Height;
            int destWidth = (int)(sourceWidth * nPercent);
            int destHeight = (int)(sourceHeight * nPercent);

            Bitmap bmPhoto = new Bitmap(destWidth,destHeight, PixelFormat.Format24bppRgb);
            bmPhoto.SetResolution(imgPhoto.HorizontalResolution, imgPhoto.VerticalResolution);
            using (var grPhoto = Graphics.FromImage(bmPhoto))
            {                
                grPhoto.InterpolationMode = InterpolationMode.HighQualityBicubic;

                // No background fill is needed here, since the scaled image covers the whole
                // bitmap.
                grPhoto.DrawImage(imgPhoto,new Rectangle(0,0,destWidth,destHeight),new Rectangle(0,0,sourceWidth,sourceHeight),GraphicsUnit.Pixel);
            }
                       

            return bmPhoto;
        }
    }
}

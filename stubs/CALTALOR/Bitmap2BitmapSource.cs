// Stand-in for CALTALOR.Bitmap2BitmapSource of the imaging SDK, which can't be had: converts the
// SDK's GDI+ bitmaps for WPF callers. (WPF does not run under Mono: read through, not run.)
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Windows.Media.Imaging;

namespace CALTALOR
{
    public static class Bitmap2BitmapSource
    {
        /// <summary>
        /// Copies a bitmap into a frozen BitmapSource through a PNG stream, which keeps the alpha
        /// channel; null for a null bitmap.
        /// </summary>
        public static BitmapSource GetBitmapSource(Bitmap bitmap)
        {
            if (bitmap == null)
                return null;
            using (MemoryStream stream = new MemoryStream())
            {
                lock (bitmap)
                    bitmap.Save(stream, ImageFormat.Png);
                stream.Seek(0, SeekOrigin.Begin);
                BitmapSource source = BitmapFrame.Create(stream, BitmapCreateOptions.None, BitmapCacheOption.OnLoad);
                source.Freeze();
                return source;
            }
        }
    }
}

using System.Windows;
using System.Windows.Media;

namespace System.Windows.Media.Imaging
{
    /// <summary>
    /// Provides writeable bitmap extension methods: copying a part of one bitmap onto another and
    /// turning a bitmap by quarter turns, written with WPF's own imaging classes.
    /// </summary>
    public static class WriteableBitmapExtensions
    {
        /// <summary>
        /// Draws sourceRect of source (pixels) into destRect of the bitmap (pixels), scaled to fit
        /// and alpha blended over what the bitmap already holds. The bitmap must be Pbgra32, as
        /// BitmapFactory.New makes it.
        /// </summary>
        public static void Blit(this WriteableBitmap bmp, Rect destRect, WriteableBitmap source, Rect sourceRect)
        {
            int w = bmp.PixelWidth;
            int h = bmp.PixelHeight;
            // Drawing works in device-independent units, 96 to the inch.
            double sx = 96.0 / bmp.DpiX;
            double sy = 96.0 / bmp.DpiY;
            var dest = new Rect(destRect.X * sx, destRect.Y * sy, destRect.Width * sx, destRect.Height * sy);
            var part = new CroppedBitmap(source, new Int32Rect((int)sourceRect.X, (int)sourceRect.Y, (int)sourceRect.Width, (int)sourceRect.Height));

            var visual = new DrawingVisual();
            using (DrawingContext dc = visual.RenderOpen())
            {
                dc.DrawImage(bmp.Clone(), new Rect(0, 0, w * sx, h * sy));
                dc.DrawImage(part, dest);
            }
            var target = new RenderTargetBitmap(w, h, bmp.DpiX, bmp.DpiY, PixelFormats.Pbgra32);
            target.Render(visual);

            var pixels = new int[w * h];
            target.CopyPixels(pixels, w * 4, 0);
            bmp.WritePixels(new Int32Rect(0, 0, w, h), pixels, w * 4, 0);
        }

        /// <summary>
        /// Returns a new bitmap turned clockwise by angle degrees (a multiple of 90).
        /// </summary>
        public static WriteableBitmap Rotate(this WriteableBitmap bmp, int angle)
        {
            return new WriteableBitmap(new TransformedBitmap(bmp, new RotateTransform(angle)));
        }
    }
}

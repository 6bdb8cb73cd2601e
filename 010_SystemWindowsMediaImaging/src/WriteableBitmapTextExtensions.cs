using System.Windows.Media;
using System.Windows;
using System;

namespace System.Windows.Media.Imaging
{
    /// <summary>
    /// Provides writeable bitmap extension methods.
    /// </summary>
    public static class WriteableBitmapTextExtensions
    {
        public static void DrawText(this WriteableBitmap wBmp, Point at, string text, Typeface typeFace, double fontSize,
                        Color color)
        {
            // Culture is fixed to en-us and flow to left-to-right, whatever the caller's culture.
            var ft = new FormattedText(text, new System.Globalization.CultureInfo("en-us"), FlowDirection.LeftToRight,
                                       typeFace, fontSize, new SolidColorBrush(color));
            wBmp.DrawText(at, ft);
        }

        /// <summary>
        /// "Renders" the formatted text into the bitmap at the provided tocation.  Scaling is taken
        /// into account relative to the writeable bitmap.
        /// </summary>
        /// <param name="at">Location to place the "upper left" corner of the drawing.</param>
        /// <param name="text">Text to draw.</param>
        public static void DrawText(this WriteableBitmap wBmp, Point at, FormattedText text)
        {

            // create the drawing
            var visual = new DrawingVisual();
            var drawingContext = visual.RenderOpen();
            // Drawn at the origin so the render target only needs the text's extent in pixels (100
            // units at 144 DPI gives 150). The blit does the placement at the given point.
            drawingContext.DrawText(text, new Point(0,0));
            // Drawing content is committed only on Close, so it must come before rendering.
            drawingContext.Close();

            // create a rendering target
            var bmp = new RenderTargetBitmap(Convert.ToInt32((text.Width * wBmp.DpiX) / 96), 
                                            Convert.ToInt32((text.Height * wBmp.DpiY) / 96),
                                            wBmp.DpiX, wBmp.DpiY, PixelFormats.Pbgra32);
                        
            // render the drawing
            bmp.Render(visual);

            // Blit it the specific location
            wBmp.Blit(new Rect(at.X, at.Y, bmp.PixelWidth, bmp.PixelHeight), new WriteableBitmap(bmp), new Rect(0, 0, bmp.PixelWidth, bmp.PixelHeight));
        }
    }
}

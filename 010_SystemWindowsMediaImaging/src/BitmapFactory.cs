using System;

namespace System.Windows.Media.Imaging
{
    /// <summary>
    /// Provides writeable bitmap extension methods.
    /// </summary>
    public static class BitmapFactory
    {
        /// <summary>
        /// Initializes a new WriteableBitmap to the specified dimensions.
        /// </summary>
        /// <param name="pixelWidth">The pixel width of the desired writeable bitmap.</param>
        /// <param name="pixelHeight">The pixel height of the desired writeable bitmap.</param>
        public static WriteableBitmap New(int pixelWidth, int pixelHeight)
        {
            // 96 DPI makes one pixel equal one device-independent unit. Pbgra32 is not indexed, so
            // no palette is needed.
            return new WriteableBitmap(pixelWidth, pixelHeight, 96, 96, PixelFormats.Pbgra32, null); ;
        }
        
        /// <summary>
        /// Converts the source bitmap to the Pbgra32 pixel format to allow drawing
        /// with alpha support.
        /// </summary>
        /// <param name="source">The bitmap to convert.</param>
        /// <returns>A new instance of the WriteableBitmap class.</returns>
        public static WriteableBitmap ConvertToPbgra32Format(BitmapSource source)
        {
            // Already Pbgra32, so the conversion is skipped, but a new WriteableBitmap is still
            // returned.
            if (source.Format == PixelFormats.Pbgra32)
                return new WriteableBitmap(source);

            // Convert format
            var conv = new FormatConvertedBitmap();
            // Source and DestinationFormat take effect together at EndInit, so both must be set
            // before it.
            conv.BeginInit();
            conv.Source = source;
            conv.DestinationFormat = PixelFormats.Pbgra32;
            conv.EndInit();

            // Copy the pixels
            return new WriteableBitmap(conv);
        }
    }
}

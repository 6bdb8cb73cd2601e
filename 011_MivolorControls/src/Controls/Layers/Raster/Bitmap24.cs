using System.Drawing;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;

namespace Mivolor.Controls.Controls.Layers.Raster
{
    /// <summary>
    /// Byte access to a bitmap as 24 bits per pixel (B, G, R). LockBitmap copies the pixels into
    /// ImageBytes, rows RowSizeBytes apart; UnlockBitmap writes them back into the bitmap.
    /// </summary>
    public class Bitmap24
    {
        /// <summary>
        /// The bitmap whose pixels are accessed.
        /// </summary>
        public Bitmap m_Bitmap;

        /// <summary>
        /// The pixels while the bitmap is locked.
        /// </summary>
        public byte[] ImageBytes;

        /// <summary>
        /// Bytes per row, padding included.
        /// </summary>
        public int RowSizeBytes;

        private BitmapData _bitmapData;

        public Bitmap24(Bitmap bitmap)
        {
            m_Bitmap = bitmap;
        }

        public void LockBitmap()
        {
            Rectangle bounds = new Rectangle(0, 0, m_Bitmap.Width, m_Bitmap.Height);
            _bitmapData = m_Bitmap.LockBits(bounds, ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb);
            RowSizeBytes = _bitmapData.Stride;
            ImageBytes = new byte[RowSizeBytes * m_Bitmap.Height];
            Marshal.Copy(_bitmapData.Scan0, ImageBytes, 0, ImageBytes.Length);
        }

        public void UnlockBitmap()
        {
            Marshal.Copy(ImageBytes, 0, _bitmapData.Scan0, ImageBytes.Length);
            m_Bitmap.UnlockBits(_bitmapData);
            _bitmapData = null;
            ImageBytes = null;
        }
    }
}

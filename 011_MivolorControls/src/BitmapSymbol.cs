/*
 * Draws a symbol from a bitmap given at construction, handing back that same instance rather than
 * a copy.
 */
using System.Drawing;

namespace Mivolor.Controls
{
    /// <summary>
    /// Symbol drawn with a given bitmap.
    /// </summary>
    public class BitmapSymbol : Symbol
    {
        private Bitmap _image;

        public BitmapSymbol(Bitmap image)
        {
            _image = image;
        }

        public Bitmap Image
        {
            get { return _image; }
        }

        /// <summary>
        /// Returns the stored bitmap itself, so disposing or drawing on it changes this symbol too.
        /// </summary>
        public override Bitmap GetBitmap()
        {
            return _image;
        }
    }
}

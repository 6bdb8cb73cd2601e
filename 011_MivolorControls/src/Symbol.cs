using System.Drawing;

namespace Mivolor.Controls
{
    /// <summary>
    /// Marker drawn at a point feature: a bitmap centred on the point, scaled by Scale and moved
    /// by Offset (in pixels).
    /// </summary>
    public abstract class Symbol
    {
        private System.Drawing.Point _offset = System.Drawing.Point.Empty;
        private float _scale = 1.0f;

        /// <summary>
        /// Gets the image of the symbol.
        /// </summary>
        public abstract Bitmap GetBitmap();

        public System.Drawing.Point Offset
        {
            get { return _offset; }
            set { _offset = value; }
        }

        public float Scale
        {
            get { return _scale; }
            set { _scale = value; }
        }
    }
}

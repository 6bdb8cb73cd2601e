/*
 * Base for sprites drawn over the map at a fixed offset from a corner. The margins and two anchor
 * flags decide which corner: unanchored axes measure from the left or top edge, anchored ones from
 * the right or bottom edge. As a result, anchored sprites move when the map resizes. Subclasses
 * supply the Bitmap and call OnMapSpriteImageChanged when it changes. Location changes come from
 * the margin or anchor setters and from map resizes, and GetLocation and Paint compute the same
 * rectangle from the current map size.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Windows.Forms;

namespace Fentafen.Mivolor.Controls
{
    public abstract class MapSpriteBase : IMapSprite
    {
        #region Variables

        private int _marginX;
        private int _marginY;
        private bool _rightAnchored;
        private bool _bottomAnchored;
        private Map _map;
        private Cursor _mapCursor;

        #endregion

        #region Abstract

        public abstract Bitmap Bitmap { get; }
        public override event EventHandler MapSpriteImageChanged;
        public override event EventHandler MapSpriteLocationChanged;

        #endregion

        #region Constructor

        /// <summary>
        /// Without margins or anchors the sprite sits at the map's top-left corner. A null map is
        /// allowed and simply skips the Resize subscription.
        /// </summary>
        public MapSpriteBase(Map map)
        {
            _map = map;
            if (_map != null)
            {
                _map.Resize += new EventHandler(OnMapResize);
            }
        }

        public MapSpriteBase(Map map, int marginX, int marginY)
        {
            _map = map;
            _marginX = marginX;
            _marginY = marginY;
            if (_map != null)
            {
                _map.Resize += new EventHandler(OnMapResize);
            }
        }

        public MapSpriteBase(Map map, int marginX, int marginY, bool rightAnchored, bool bottomAnchored)
        {
            _map = map;
            _marginX = marginX;
            _marginY = marginY;
            _rightAnchored = rightAnchored;
            _bottomAnchored = bottomAnchored;
            if (_map != null)
            {
                _map.Resize += new EventHandler(OnMapResize);
            }
        }

        #endregion

        #region Properties

        /// <summary>
        /// This setter and the three below raise MapSpriteLocationChanged only when the value
        /// actually changes, so repeated equal assignments trigger nothing.
        /// </summary>
        protected int MarginX
        {
            get
            {
                return _marginX;
            }
            set
            {
                if (_marginX != value)
                {
                    _marginX = value;
                    this.OnMapSpriteLocationChanged(new EventArgs());
                }
            }
        }

        protected int MarginY
        {
            get
            {
                return _marginY;
            }
            set
            {
                if (_marginY != value)
                {
                    _marginY = value;
                    this.OnMapSpriteLocationChanged(new EventArgs());
                }
            }
        }

        protected bool RightAnchored
        {
            get
            {
                return _rightAnchored;
            }
            set
            {
                if (_rightAnchored != value)
                {
                    _rightAnchored = value;
                    this.OnMapSpriteLocationChanged(new EventArgs());
                }
            }
        }

        protected bool BottomAnchored
        {
            get
            {
                return _bottomAnchored;
            }
            set
            {
                if (_bottomAnchored != value)
                {
                    _bottomAnchored = value;
                    this.OnMapSpriteLocationChanged(new EventArgs());
                }
            }
        }

        public Map Map
        {
            get
            {
                return _map;
            }
        }

        #endregion

        #region Methods

        /// <summary>
        /// Unanchored sprites keep the same left and top offsets at any map size, so only anchored
        /// ones report a location change.
        /// </summary>
        private void OnMapResize(object sender, EventArgs e)
        {
            if (_rightAnchored || _bottomAnchored)
            {
                this.OnMapSpriteLocationChanged(new EventArgs());
            }
        }

        #region IMapSprite Members

        public override Cursor MapCursor
        {
            get
            {
                return _mapCursor;
            }
        }

        /// <summary>
        /// Sprites have no multi-step operation, so there is nothing to cancel.
        /// </summary>
        public override void InvalidateCurrentOperation()
        {
        }

        protected virtual void OnMapSpriteImageChanged(EventArgs e)
        {
            if (MapSpriteImageChanged != null)
                MapSpriteImageChanged(this, e);
        }

        protected virtual void OnMapSpriteLocationChanged(EventArgs e)
        {
            if (MapSpriteLocationChanged != null)
                MapSpriteLocationChanged(this, e);
        }

        /// <summary>
        /// Example: with a 75-pixel-wide bitmap and MarginX 10 on an 800-wide map, left is 715 when
        /// right-anchored and 10 otherwise. Top is computed the same way from MarginY, the height
        /// and BottomAnchored.
        /// </summary>
        public override System.Drawing.Rectangle GetLocation(int width, int height)
        {
            Bitmap image = this.Bitmap;

            int left = this.RightAnchored ? width - this.MarginX - image.Width : this.MarginX;
            int top = this.BottomAnchored ? height - this.MarginY - image.Height : this.MarginY;

            return new System.Drawing.Rectangle(left, top, image.Width, image.Height);
        }

        object _lock = new object();
        /// <summary>
        /// Draws nothing when the subclass has no bitmap. The bitmap is locked while it is drawn,
        /// so drawing waits for any other code holding a lock on the same bitmap.
        /// </summary>
        public override void Paint(Graphics g, int width, int height)
        {
            Bitmap image = this.Bitmap;
            if (image != null)
            {
                int left = this.RightAnchored ? width - this.MarginX - image.Width : this.MarginX;
                int top = this.BottomAnchored ? height - this.MarginY - image.Height : this.MarginY;
                
                lock(image) { g.DrawImageUnscaled(image, left, top); }
            }
        }

        #endregion

        #endregion
    }
}

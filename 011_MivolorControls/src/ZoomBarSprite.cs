/*
 * Draws a vertical zoom control into one bitmap and turns mouse input on it into map zoom changes.
 * The bitmap has a zoom-in button at the top, a bar with one tile per zoom level of the current
 * view, a slider, and a zoom-out button. UpdateBitmap builds the bitmap and also records the hit
 * rectangles that the mouse and tooltip handlers test, so those handlers only match what was last
 * drawn. Map zoom, view and size events all lead back to UpdateBitmap. A slider drag keeps a
 * temporary zoom that is redrawn on each move and only sent to the map on mouse up.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Mivolor.Controls
{
    public class ZoomBarSprite : MapSpriteBase
	{
		#region Private and Public Fields

        /// <summary>
        /// The zoom shown by the slider while it is being dragged. It is clamped to the current
        /// view's limits on each move.
        /// </summary>
        private int _tempZoom = 1;
        private bool _isdraging = false;
        private Image _backgroundImageSlider = Icons.slider;
        private Image _backgroundImageBarPart = Icons.zoombar;
        private Image _backgroundImageZoomIn = Icons.zoom_in;
        private Image _backgroundImageZoomOut = Icons.zoom_out;
        private string _zoomInToolTipText = "Increase the zoom of the map";
        private string _zoomOutToolTipText = "Decrease the zoom of the map";
        private string _sliderToolTipText = "Move up or down to change the zoom of the map";
        private string _barPartToolTipText = "Click to change the zoom of the map";
		private Rectangle _zoomInLocation = Rectangle.Empty;
		private Rectangle _zoomOutLocation = Rectangle.Empty;
		private Rectangle _sliderLocation = Rectangle.Empty;
		private Rectangle _barLocation = Rectangle.Empty;
		private Bitmap _bitmap;
		private ZoomBarDisplayMode _lastZoomBarDisplayMode;
		/// <summary>
		/// The full height of the bar, stored by UpdateBitmap and read by GetZoomBarMode on the
		/// next size change.
		/// </summary>
		private int _normalSizeBarHeight;

		#endregion

		public ZoomBarSprite(Map map)
			: base(map)
		{
			// Subscribes and draws once through OnZoomChanged. The constructor then calls
			// UpdateBitmap again, so the mode is computed after _normalSizeBarHeight has been set.
			RegisterMap();
			UpdateBitmap();
		}

		public ZoomBarSprite(Map map, int marginX, int marginY)
			: base(map, marginX, marginY)
		{
			RegisterMap();
			UpdateBitmap();
		}

        public ZoomBarSprite(Map map, int marginX, int marginY, bool rightAnchored, bool bottomAnchored)
            : base(map, marginX, marginY, rightAnchored, bottomAnchored)
		{
			RegisterMap();
			UpdateBitmap();
		}

		private void RegisterMap()
		{
			OnZoomChanged(base.Map, new ZoomEventArgs(Map.OrthoZoom));
			base.Map.ZoomChanged += new ZoomChangedEventHandler(OnZoomChanged);
			base.Map.InternalZoomChanged += new ZoomChangedEventHandler(OnZoomChanged);
			base.Map.MinimumOrthoZoomChanged += new ZoomChangedEventHandler(OnZoomChanged);
			base.Map.MaximumOrthoZoomChanged += new ZoomChangedEventHandler(OnZoomChanged);
			base.Map.MinimumObliqueZoomChanged += new ZoomChangedEventHandler(OnZoomChanged);
			base.Map.MaximumObliqueZoomChanged += new ZoomChangedEventHandler(OnZoomChanged);

			base.Map.ViewChanged += new ViewChangedEventHandler(OnViewChanged);
			base.Map.InternalViewChanged += new ViewChangedEventHandler(OnViewChanged);

			base.Map.SizeChanged += new EventHandler(OnSizeChanged);
		}


        public override void UnregisterMap()
        {
            // Removing with new delegate instances works because delegates with the same target
            // and method compare equal.
            base.Map.ZoomChanged -= new ZoomChangedEventHandler(OnZoomChanged);
            base.Map.InternalZoomChanged -= new ZoomChangedEventHandler(OnZoomChanged);
            base.Map.MinimumOrthoZoomChanged -= new ZoomChangedEventHandler(OnZoomChanged);
            base.Map.MaximumOrthoZoomChanged -= new ZoomChangedEventHandler(OnZoomChanged);
            base.Map.MinimumObliqueZoomChanged -= new ZoomChangedEventHandler(OnZoomChanged);
            base.Map.MaximumObliqueZoomChanged -= new ZoomChangedEventHandler(OnZoomChanged);

            base.Map.ViewChanged -= new ViewChangedEventHandler(OnViewChanged);
            base.Map.InternalViewChanged -= new ViewChangedEventHandler(OnViewChanged);

            base.Map.SizeChanged -= new EventHandler(OnSizeChanged);
        }

		#region MapFrame Sprite Members

		public override Bitmap Bitmap
		{
			get
			{
				return _bitmap;
			}
		}

		public override bool OnMouseDown(MouseEventArgs e)
		{
			// Any press inside a part returns true, but only a press on the slider starts a drag.
			if (_zoomInLocation != Rectangle.Empty && _zoomInLocation.Contains(e.Location))
			{
				return true;
			}
			else if (_zoomOutLocation != Rectangle.Empty && _zoomOutLocation.Contains(e.Location))
			{
				return true;
			}
			else if (_sliderLocation != Rectangle.Empty && _sliderLocation.Contains(e.Location))
			{
                if (Map != null)
                {
                    _isdraging = true;
                    // Saves the current zoom of the active view, so a press and release with no
                    // movement keeps that zoom.
                    _tempZoom = (Map.View == ViewType.Mosaic) ? Map.OrthoZoom : Map.ObliqueZoom;
                }
				return true;
			}
            else if (_barLocation != Rectangle.Empty && _barLocation.Contains(e.Location))
			{
				return true;
			}
			return false;
		}

		public override bool OnMouseMove(MouseEventArgs e)
		{
            if (_isdraging && Map != null && _backgroundImageBarPart != null)
			{
                // The pointer's y position becomes a zoom level, then is clamped to the active
                // view's min and max so the slider cannot leave the bar.
                _tempZoom = GetZoomInMousePosition(e.Location);
                if (Map.View == ViewType.Mosaic)
                {
                    if (_tempZoom < Map.MinimumOrthoZoom) _tempZoom = Map.MinimumOrthoZoom;
                    if (_tempZoom > Map.MaximumOrthoZoom) _tempZoom = Map.MaximumOrthoZoom;
                }
                else
                {
                    if (_tempZoom < Map.MinimumObliqueZoom) _tempZoom = Map.MinimumObliqueZoom;
                    if (_tempZoom > Map.MaximumObliqueZoom) _tempZoom = Map.MaximumObliqueZoom;
                }

                UpdateBitmap();

				return true;
			}
			return false;
		}

		public override bool OnMouseUp(MouseEventArgs e)
		{
            if (_isdraging && Map != null)
			{
                _isdraging = false;

                if (Map.View == ViewType.Mosaic)
                {
                    // A finished drag sends the zoom to the map only now, on release.
                    Map.SetOrthoZoom(_tempZoom, true);
                }
                else
                {
                    Map.SetOrthoZoom(_tempZoom+15, true);
                }
				return true;
			}
            else if (Map != null)
			{
                // The buttons step the ortho zoom by one. ExecuteMouseUp drops steps that fall
                // outside the ortho range, but still reports the release as taken.
                if (ExecuteMouseUp(_zoomInLocation, e.Location, Map.OrthoZoom+1)) 
                    return true;
                else if (ExecuteMouseUp(_zoomOutLocation, e.Location, Map.OrthoZoom -1))
                    return true;
                else if (_barLocation != Rectangle.Empty && _barLocation.Contains(e.Location))
				{
                    // A bar click jumps straight to the level under the pointer, with no clamping
                    // here.
                    int v = GetZoomInMousePosition(e.Location);
                    if (v != -1)
                    {
                        if (Map.View == ViewType.Mosaic)
                            Map.OrthoZoom = v;
                        else
                            Map.ObliqueZoom = v;
                        return true;
                    }
				}
			}
			return false;
		}



		public override bool OnMouseClick(MouseEventArgs e)
		{
			// Clicks and double clicks on any part return true, and all others return false.
			if ((_zoomInLocation != Rectangle.Empty && _zoomInLocation.Contains(e.Location)) ||
				(_zoomOutLocation != Rectangle.Empty && _zoomOutLocation.Contains(e.Location)) ||
				(_sliderLocation != Rectangle.Empty && _sliderLocation.Contains(e.Location)) ||
				(_barLocation != Rectangle.Empty && _barLocation.Contains(e.Location)))
			{
				return true;
			}
			return false;
		}

		public override bool OnMouseDoubleClick(MouseEventArgs e)
		{
			if ((_zoomInLocation != Rectangle.Empty && _zoomInLocation.Contains(e.Location)) ||
				(_zoomOutLocation != Rectangle.Empty && _zoomOutLocation.Contains(e.Location)) ||
				(_sliderLocation != Rectangle.Empty && _sliderLocation.Contains(e.Location)) ||
				(_barLocation != Rectangle.Empty && _barLocation.Contains(e.Location)))
			{
				return true;
			}
			return false;
		}

		public override string GetToolTip(int x, int y)
		{
			// The slider is tested before the bar that lies under it, so its own tooltip wins.
			if (_zoomInLocation != Rectangle.Empty && _zoomInLocation.Contains(x, y))
			{
				return _zoomInToolTipText;
			}
			else if (_zoomOutLocation != Rectangle.Empty && _zoomOutLocation.Contains(x, y))
			{
				return _zoomOutToolTipText;
			}
			else if (_sliderLocation != Rectangle.Empty && _sliderLocation.Contains(x, y))
			{
				return _sliderToolTipText;
			}
			else if (_barLocation != Rectangle.Empty && _barLocation.Contains(x, y))
			{
				return _barPartToolTipText;
			}
			return String.Empty;
		}

		/// <summary>
		/// Always reports false, and ignores any value that is set.
		/// </summary>
		public override bool Pressed
		{
			get
			{
				return false;
			}
			set
			{
			}
		}

		#endregion

		#region Private and Public Members

		private void UpdateBitmap()
		{
			// Cleared first, so if Map or the bar tile is missing the Bitmap property returns
			// null.
			_bitmap = null;
			if (Map == null || _backgroundImageBarPart == null)
				return;
			// The mode is read before _normalSizeBarHeight is updated below, so it uses the
			// previous call's height. On the first call that height is 0.
			_lastZoomBarDisplayMode = GetZoomBarMode();
			// The number of zoom levels, with both ends included. For example, min 1 and max 19
			// gives 19 tiles.
			int totalPart = (Map.View == ViewType.Mosaic) ? Map.MaximumOrthoZoom - Map.MinimumOrthoZoom + 1 : Map.MaximumObliqueZoom - Map.MinimumObliqueZoom + 1;

			int zoomInHeight = (_backgroundImageZoomIn == null ? 0 : _backgroundImageZoomIn.Height);
			int zoomInWidth = (_backgroundImageZoomIn == null ? 0 : _backgroundImageZoomIn.Width);

			int zoomOutHeight = (_backgroundImageZoomOut == null ? 0 : _backgroundImageZoomOut.Height);
			int zoomOutWidth = (_backgroundImageZoomOut == null ? 0 : _backgroundImageZoomOut.Width);

			int barPartHeight = _backgroundImageBarPart.Height * totalPart;
			int barPartWidth = _backgroundImageBarPart.Width;

			// The buttons start at x = 0 and the bar at x = 11, so the bitmap is 11 pixels wider
			// than a tile.
			int width = 11+ _backgroundImageBarPart.Width;
			int height = barPartHeight + zoomInHeight + zoomOutHeight;

			int z = (_isdraging ? _tempZoom : Map.Zoom);
			// Slider y = (MaximumZoom - zoom) * tileHeight + zoomInHeight - 1. For example, max
			// 19, zoom 17, tile 10 and button 20 give 20 + 20 - 1 = 39, so a higher zoom sits
			// nearer the top.
			Point p = new Point(5, (Map.MaximumZoom - z) * _backgroundImageBarPart.Height + zoomInHeight-1);
            _zoomInLocation = new Rectangle(0, 0, zoomInWidth, zoomInHeight);
            _barLocation = (_lastZoomBarDisplayMode == ZoomBarDisplayMode.Normal) ? new Rectangle(11, zoomInHeight, barPartWidth, barPartHeight) : Rectangle.Empty;
            _sliderLocation = Rectangle.Empty;

            // In Shrink mode the zoom-out button moves up directly under zoom-in and the bar is
            // neither drawn nor clicked, though the bitmap keeps its full height.
            if (_lastZoomBarDisplayMode == ZoomBarDisplayMode.Shrink)
                _zoomOutLocation = new Rectangle(0, zoomInHeight, zoomOutWidth, zoomOutHeight);
            else
                _zoomOutLocation = new Rectangle(0, zoomInHeight + barPartHeight, zoomOutWidth, zoomOutHeight);
            // This is the height of the Normal layout, even when Shrink mode hides the bar.
            _normalSizeBarHeight = zoomInHeight + barPartHeight + zoomOutHeight;

			_bitmap = new Bitmap(width, height, System.Drawing.Imaging.PixelFormat.Format32bppArgb);
			Graphics g = Graphics.FromImage(_bitmap);
			
            if (_backgroundImageZoomIn != null)
				g.DrawImage(_backgroundImageZoomIn, _zoomInLocation);

            if (_lastZoomBarDisplayMode == ZoomBarDisplayMode.Normal)
            {
                for (int i = 0; i < totalPart; i++)
                {
                    g.DrawImage(_backgroundImageBarPart, new Point(11, zoomInHeight + i * _backgroundImageBarPart.Height));
                }

                if (_backgroundImageSlider != null)
                {
                    _sliderLocation = new Rectangle(p, _backgroundImageSlider.Size);
                    g.DrawImage(_backgroundImageSlider, _sliderLocation);
                }
            }

			if (_backgroundImageZoomOut != null)
				g.DrawImage(_backgroundImageZoomOut, _zoomOutLocation);

            g.Dispose();
            // Tells listeners that a new bitmap is ready to draw.
            OnMapSpriteImageChanged(new EventArgs());
		}

		#region Event Members

        private bool ExecuteMouseUp(Rectangle rect, Point point, int zoom)
        {
            if (rect != Rectangle.Empty && rect.Contains(point))
            {
                // The target is checked against the ortho limits, whichever view is active.
                if (Map != null && Map.MaximumOrthoZoom >= zoom && Map.MinimumOrthoZoom <= zoom)
                    Map.SetOrthoZoom(zoom, true);

                return true;
            }
            return false;
        }


		private void OnZoomChanged(object sender, ZoomEventArgs e)
		{
			UpdateBitmap();
		}

		private void OnViewChanged(object sender, ViewEventArgs e)
		{
			UpdateBitmap();
		}

		private void OnSizeChanged(object sender, EventArgs e)
		{
			// Only a switch between Normal and Shrink needs a redraw, so other resizes are
			// ignored.
			if (_lastZoomBarDisplayMode != GetZoomBarMode())
				UpdateBitmap();
		}

		#endregion

        private ZoomBarDisplayMode GetZoomBarMode()
        {
            // When IntelligentZoomBar is set, the mode is always Normal, whatever the map height.
            if (Map.IntelligentZoomBar)
            {
                return ZoomBarDisplayMode.Normal;
			}
            else
            {
                // For example, a stored height of 300 plus a margin of 10 against a map height of
                // 280 gives Shrink.
                if ((_normalSizeBarHeight + MarginY) > Map.Height)
                    return ZoomBarDisplayMode.Shrink;
                else
                    return ZoomBarDisplayMode.Normal;
			}
        }

        private int GetZoomInMousePosition(Point p)
		{
            if (Map != null && _backgroundImageBarPart != null)
            {
                int y = _backgroundImageZoomIn == null ? 0 : _backgroundImageZoomIn.Height;

                int z = (Map.View == ViewType.Mosaic) ? Map.MaximumOrthoZoom : Map.MaximumObliqueZoom;

                // The division is on ints, so it truncates before the cast. For example, y = 45,
                // button 20 and tile 10 give 25 / 10 = 2, so max 19 maps to 17. A y a few pixels
                // above the bar also gives index 0.
                int index = Convert.ToInt32(Math.Floor((double)((p.Y - y) / _backgroundImageBarPart.Height)));
                return z - index;
            }
            // -1 is returned only when Map or the bar tile is missing.
            return -1;
            
        }

		#endregion

    }


}

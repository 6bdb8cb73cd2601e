/*
 * Draws a zoom control on the map as one bitmap: a zoom-in button, a bar with one segment image
 * per zoom level and a slider on it, and a zoom-out button. UpdateBitmap recomputes the hit
 * rectangle for each part and redraws the bitmap. It runs at construction, on every zoom,
 * zoom-limit and view event the map raises, on size changes that switch the display mode, and
 * during slider drags. The mouse handlers hit-test those rectangles and return true to claim an
 * event. A drag starts on mouse down over the slider, tracks a clamped temporary zoom while the
 * mouse moves, and writes it to the orthographic or oblique zoom of the map on mouse up.
 */
namespace Fentafen.Mivolor.Controls
{
    using System;
    using System.Drawing;
    using System.Windows.Forms;

    public class ZoomBarSprite : MapSpriteBase
    {
        private bool _isdraging = false;		// for dragging
        /// <summary>
        /// Rebuilt by UpdateBitmap, and left null when the map or the bar segment image is missing.
        /// </summary>
        private Bitmap _bitmap;

        /// <summary>
        /// Mode used in the last UpdateBitmap. OnSizeChanged compares against it so that it redraws
        /// only when the mode would change.
        /// </summary>
        private ZoomBarDisplayMode _lastZoomBarDisplayMode;
        /// <summary>
        /// Full height of zoom-in, bar and zoom-out from the last UpdateBitmap, read by
        /// GetZoomBarMode. It stays 0 until the first redraw.
        /// </summary>
        private int _normalSizeBarHeight;

        /// <summary>
        /// Zoom shown by the slider while dragging. It reaches the map only on mouse up.
        /// </summary>
        private int _tempZoom = 1;

        #region Zoom Bar

        private Image _backgroundImageSlider = Icons.slider;
        private Image _backgroundImageBarPart = Icons.zoombar;

        private Image _backgroundImageZoomIn = Icons.zoom_in;
        private Image _backgroundImageZoomOut = Icons.zoom_out;

        private string _zoomInToolTipText = "Increase the zoom of the map";
        private string _zoomOutToolTipText = "Decrease the zoom of the map";
        private string _sliderToolTipText = "Move up or down to change the zoom of the map";
        private string _barPartToolTipText = "Click to change the zoom of the map";

        /// <summary>
        /// Hit rectangles in bitmap coordinates, set by UpdateBitmap. Rectangle.Empty marks a part
        /// that is not shown, and every hit test skips empty rectangles.
        /// </summary>
        private Rectangle _zoomInLocation = Rectangle.Empty;
        private Rectangle _zoomOutLocation = Rectangle.Empty;
        private Rectangle _sliderLocation = Rectangle.Empty;
        private Rectangle _barLocation = Rectangle.Empty;

        #endregion

        public ZoomBarSprite(Map map)
            : base(map)
        {
            // RegisterMap draws once through OnZoomChanged, which records the full bar height.
            // This second UpdateBitmap can then choose Shrink mode from that height, which the
            // first draw could not.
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

        #region Initialization code

        private void RegisterMap()
        {
            // Draws before subscribing, so the sprite has a bitmap even if no map event follows.
            OnZoomChanged(Map, new ZoomEventArgs(Map.OrthoZoom));

            Map.ZoomChanged += new ZoomChangedEventHandler(this.OnZoomChanged);
            Map.InternalZoomChanged += new ZoomChangedEventHandler(this.OnZoomChanged);
            Map.MinimumOrthoZoomChanged += new ZoomChangedEventHandler(this.OnZoomChanged);
            Map.MaximumOrthoZoomChanged += new ZoomChangedEventHandler(this.OnZoomChanged);
            Map.MinimumObliqueZoomChanged += new ZoomChangedEventHandler(this.OnZoomChanged);
            Map.MaximumObliqueZoomChanged += new ZoomChangedEventHandler(this.OnZoomChanged);
            Map.ViewChanged += new ViewChangedEventHandler(this.OnViewChanged);
            Map.InternalViewChanged += new ViewChangedEventHandler(this.OnViewChanged);
            Map.SizeChanged += new EventHandler(this.OnSizeChanged);
        }

        public override void UnregisterMap()
        {
            // Removing a freshly created delegate still detaches the earlier handler, because
            // delegates compare equal by target and method.
            Map.ZoomChanged -= new ZoomChangedEventHandler(OnZoomChanged);
            Map.InternalZoomChanged -= new ZoomChangedEventHandler(OnZoomChanged);
            Map.MinimumOrthoZoomChanged -= new ZoomChangedEventHandler(OnZoomChanged);
            Map.MaximumOrthoZoomChanged -= new ZoomChangedEventHandler(OnZoomChanged);
            Map.MinimumObliqueZoomChanged -= new ZoomChangedEventHandler(OnZoomChanged);
            Map.MaximumObliqueZoomChanged -= new ZoomChangedEventHandler(OnZoomChanged);
            Map.ViewChanged -= new ViewChangedEventHandler(OnViewChanged);
            Map.InternalViewChanged -= new ViewChangedEventHandler(OnViewChanged);
            Map.SizeChanged -= new EventHandler(OnSizeChanged);
        }

        #endregion

        #region gestion des evenements

        public override bool OnMouseDown(MouseEventArgs e)
        {
            // Returning true for a press on a button or the bar claims the event. The zoom itself
            // changes on mouse up.
            if (_zoomInLocation != Rectangle.Empty && _zoomInLocation.Contains(e.Location))
                return true;

            if (_zoomOutLocation != Rectangle.Empty && _zoomOutLocation.Contains(e.Location))
                return true;

            // The slider is tested before the bar, whose rectangle it overlaps, so a press on it
            // starts a drag instead of counting as a bar click.
            if (_sliderLocation != Rectangle.Empty && _sliderLocation.Contains(e.Location))
            {
                if (Map != null)
                {
                    _isdraging = true;
                    // Seeds the drag with the current zoom of the active view, so a release
                    // without movement keeps the same level.
                    _tempZoom = (Map.View == MapView.Orthographic) ? Map.OrthoZoom : Map.ObliqueZoom;
                }
                return true;
            }

            if (_barLocation != Rectangle.Empty && _barLocation.Contains(e.Location))
                return true;

            return false;
        }

        public override bool OnMouseMove(MouseEventArgs e)
        {
            // Acts only during a slider drag. Ordinary moves over the sprite return false.
            if (_isdraging && Map != null && _backgroundImageBarPart != null)
            {
                // The level under the pointer is clamped to the limits of the active view. The
                // bitmap is then redrawn so the slider follows the pointer.
                _tempZoom = GetZoomInMousePosition(e.Location);

                //Check zoom limits
                if (Map.View == MapView.Orthographic)
                {
                    if (_tempZoom < Map.MinimumOrthoZoom)
                        _tempZoom = Map.MinimumOrthoZoom;

                    if (_tempZoom > Map.MaximumOrthoZoom)
                        _tempZoom = Map.MaximumOrthoZoom;
                }
                else
                {
                    if (_tempZoom < Map.MinimumObliqueZoom)
                        _tempZoom = Map.MinimumObliqueZoom;

                    if (_tempZoom > Map.MaximumObliqueZoom) _tempZoom = Map.MaximumObliqueZoom;
                }

                UpdateBitmap();
                return true;
            }
            return false;
        }

        public override bool OnMouseUp(MouseEventArgs e)
        {
            // A drag is finished first, wherever the pointer is on release, and the clamped
            // temporary zoom is applied to the active view.
            if (_isdraging && Map != null)
            {
                _isdraging = false;

                if (Map.View == MapView.Orthographic)
                {
                    Map.OrthoZoom = _tempZoom;
                }
                else
                {
                    Map.ObliqueZoom = _tempZoom;
                }

                return true;
            }

            if (Map != null)
            {
                // Both buttons set the zoom of the current view, one level at a time, with
                // no clamping here.
                int viewZoom = (Map.View == MapView.Orthographic) ? Map.OrthoZoom : Map.ObliqueZoom;
                if (ExecuteMouseUp(_zoomInLocation, e.Location, viewZoom + 1)) return true;

                if (ExecuteMouseUp(_zoomOutLocation, e.Location, viewZoom - 1)) return true;

                // A bar click maps the pointer row straight to a zoom level; unlike a drag, the
                // value is not clamped here. A result of -1 (no map or segment image) leaves the
                // zoom untouched.
                if (_barLocation != Rectangle.Empty && _barLocation.Contains(e.Location))
                {
                    int tempZoom = GetZoomInMousePosition(e.Location);
                    if (tempZoom != -1)
                    {
                        if (Map.View == MapView.Orthographic)
                        {
                            Map.OrthoZoom = tempZoom;
                        }
                        else
                        {
                            Map.ObliqueZoom = tempZoom;
                        }
                        return true;
                    }
                }
            }

            return false;
        }

        public override bool OnMouseClick(MouseEventArgs e)
        {
            if (_zoomInLocation != Rectangle.Empty && _zoomInLocation.Contains(e.Location))
                return true;

            if (_zoomOutLocation != Rectangle.Empty && _zoomOutLocation.Contains(e.Location))
                return true;

            if (_sliderLocation != Rectangle.Empty && _sliderLocation.Contains(e.Location))
                return true;

            if (_barLocation != Rectangle.Empty && _barLocation.Contains(e.Location))
                return true;

            return false;
        }

        public override bool OnMouseDoubleClick(MouseEventArgs e)
        {
            if (_zoomInLocation != Rectangle.Empty && _zoomInLocation.Contains(e.Location))
                return true;

            if (_zoomOutLocation != Rectangle.Empty && _zoomOutLocation.Contains(e.Location))
                return true;

            if (_sliderLocation != Rectangle.Empty && _sliderLocation.Contains(e.Location))
                return true;

            if (_barLocation != Rectangle.Empty && _barLocation.Contains(e.Location))
                return true;


            return false;
        }

        /// <summary>
        /// Parts are tested in the same order as the mouse handlers, so the slider text wins over
        /// the bar text where they overlap. Outside every part an empty string is returned.
        /// </summary>
        public override string GetToolTip(int x, int y)
        {
            if (_zoomInLocation != Rectangle.Empty && _zoomInLocation.Contains(x, y))
                return _zoomInToolTipText;

            if (_zoomOutLocation != Rectangle.Empty && _zoomOutLocation.Contains(x, y))
                return _zoomOutToolTipText;

            if (_sliderLocation != Rectangle.Empty && _sliderLocation.Contains(x, y))
                return _sliderToolTipText;

            if (_barLocation != Rectangle.Empty && _barLocation.Contains(x, y))
                return _barPartToolTipText;

            return string.Empty;
        }

        #endregion

        public override Bitmap Bitmap
        {
            get { return _bitmap; }
        }

        #region Unused properties

        public override bool Pressed
        {
            get { return false; }
            set { }
        }

        #endregion

        private void UpdateBitmap()
        {
            // Cleared first so that the Bitmap property returns null when the method exits early
            // below.
            _bitmap = null;

            if (Map == null || _backgroundImageBarPart == null)
                return;

            // The mode is chosen before _normalSizeBarHeight is updated, so it depends on the
            // height measured at the previous call.
            _lastZoomBarDisplayMode = GetZoomBarMode();

            // One segment per zoom level, limits inclusive: limits 1 to 18 give 18 segments.
            int numZooms = (Map.View == MapView.Orthographic) ?
                Map.MaximumOrthoZoom - Map.MinimumOrthoZoom + 1 :
                Map.MaximumObliqueZoom - Map.MinimumObliqueZoom + 1;

            int zoomIn_width = (_backgroundImageZoomIn == null) ? 0 : _backgroundImageZoomIn.Width;
            int zoomIn_height = (_backgroundImageZoomIn == null) ? 0 : _backgroundImageZoomIn.Height;

            int zoomOut_width = (_backgroundImageZoomOut == null) ? 0 : _backgroundImageZoomOut.Width;
            int zoomOut_height = (_backgroundImageZoomOut == null) ? 0 : _backgroundImageZoomOut.Height;

            int bar_width = _backgroundImageBarPart.Width;
            int bar_height = (_backgroundImageBarPart.Height) * numZooms;

            // Segments are drawn at x = 11, so the bitmap is 11 pixels wider than a segment. Its
            // height always includes the full bar, even in Shrink mode.
            int width = 11 + _backgroundImageBarPart.Width;
            int height = bar_height + zoomIn_height + zoomOut_height;

            //slider
            int zoom = (_isdraging) ? _tempZoom : Map.Zoom;

            // The slider's top sits one segment per level below the top of the bar, counted from
            // the map's maximum zoom and shifted up one pixel. For example, maximum 18, zoom 15,
            // segment height 8 and zoom-in height 20 give y = 3 * 8 - 1 + 20 = 43. During a drag
            // the temporary zoom replaces the map's zoom.
            Point sliderPosition = new Point(5, ((Map.MaximumZoom - zoom) * _backgroundImageBarPart.Height) - 1 + zoomIn_height);

            _zoomInLocation = new Rectangle(0, 0, zoomIn_width, zoomIn_height);
            if (_lastZoomBarDisplayMode == ZoomBarDisplayMode.Normal)
                _barLocation = new Rectangle(11, zoomIn_height, bar_width, bar_height);
            else
                _barLocation = Rectangle.Empty;

            // In Shrink mode the bar and slider get no rectangle, and the zoom-out button moves up
            // to sit directly under zoom-in.
            if (_lastZoomBarDisplayMode == ZoomBarDisplayMode.Shrink)
                _zoomOutLocation = new Rectangle(0, zoomIn_height, zoomOut_width, zoomOut_height);
            else
                _zoomOutLocation = new Rectangle(0, zoomIn_height + bar_height, zoomOut_width, zoomOut_height);

            if (_lastZoomBarDisplayMode == ZoomBarDisplayMode.Normal && _backgroundImageSlider != null)
                _sliderLocation = new Rectangle(sliderPosition, _backgroundImageSlider.Size);
            else
                _sliderLocation = Rectangle.Empty;

            // Recorded for GetZoomBarMode, which uses it on the next call to decide whether the
            // bar fits.
            _normalSizeBarHeight = zoomIn_height + bar_height + zoomOut_height;

            _bitmap = new Bitmap(width, height, System.Drawing.Imaging.PixelFormat.Format32bppArgb);
            // The Graphics object is disposed explicitly once drawing finishes.
            Graphics g = Graphics.FromImage(_bitmap);

            //Zoom In
            if (_backgroundImageZoomIn != null) g.DrawImage(_backgroundImageZoomIn, _zoomInLocation);

            //Bar and slider
            if (_lastZoomBarDisplayMode == ZoomBarDisplayMode.Normal)
            {
                for (int i = 0; i < numZooms; i++)
                {
                    g.DrawImage(_backgroundImageBarPart, new Point(11, zoomIn_height + i * _backgroundImageBarPart.Height));
                }
                if (_backgroundImageSlider != null) g.DrawImage(_backgroundImageSlider, new Rectangle(sliderPosition, _backgroundImageSlider.Size));
            }

            //Zoom Out
            if (_backgroundImageZoomOut != null) g.DrawImage(_backgroundImageZoomOut, _zoomOutLocation);

            g.Dispose();

            // Raised after the new bitmap is complete, so listeners read the finished image.
            OnMapSpriteImageChanged(new EventArgs());
        }

        /// <summary>
        /// Changes the zoom of the view that is shown.
        /// </summary>
        private bool ExecuteMouseUp(Rectangle rect, Point point, int zoom)
        {
            // The zoom is written as given, without clamping against the limits of the active
            // view.
            if (rect != Rectangle.Empty && rect.Contains(point) && Map != null)
            {
                if (Map.View == MapView.Orthographic)
                    Map.OrthoZoom = zoom;
                else
                    Map.ObliqueZoom = zoom;
                return true;
            }
            return false;
        }

        #region gestion pour map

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
            //changements d'affichage
            if (_lastZoomBarDisplayMode != GetZoomBarMode())
            {
                UpdateBitmap();
            }
        }

        #endregion

        private ZoomBarDisplayMode GetZoomBarMode()
        {
            ZoomBarDisplayMode displayMode;

            // With IntelligentZoomBar off, the bar shrinks when its full height plus the vertical
            // margin exceeds the map height. With it on, the mode is always Normal.
            if (!Map.IntelligentZoomBar)
            {
                displayMode = (_normalSizeBarHeight + this.MarginY > Map.Height) ? ZoomBarDisplayMode.Shrink : ZoomBarDisplayMode.Normal;
            }
            else
            {
                displayMode = ZoomBarDisplayMode.Normal;
            }

            return displayMode;
        }

        private int GetZoomInMousePosition(Point p)
        {
            if (Map != null && _backgroundImageBarPart != null)
            {
                // Rows are counted down from the top of the bar, below the zoom-in image, and each
                // segment height is one level below the maximum of the active view. With maximum
                // 18, zoom-in height 20 and segment height 8, y = 45 gives (45 - 20) / 8 = 3 and
                // zoom 15. The division is between integers, so the row is already truncated
                // before Math.Floor.
                int zoomIn_height = (_backgroundImageZoomIn == null) ? 0 : _backgroundImageZoomIn.Height;

                int maxZoom = (Map.View == MapView.Orthographic) ? Map.MaximumOrthoZoom : Map.MaximumObliqueZoom;

                return maxZoom - Convert.ToInt32(Math.Floor((double)((p.Y - zoomIn_height) / _backgroundImageBarPart.Height)));
            }
            // -1 signals that no level could be computed, and the bar-click path in OnMouseUp
            // skips it.
            return -1;
        }

    }
}

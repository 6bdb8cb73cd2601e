using System.Drawing;
using System.Windows.Forms;
using Mivolor.Controls.Geometries;

namespace Mivolor.Controls
{
    /// <summary>
    /// Represents a layer that is changing (is volatile) and that must be repainted after every single change.
    /// </summary>
    public abstract class VolatileLayer : Layer
    {
        private bool _dynamic = true;
        private bool _enableMultithreading = true; 
        private Bitmap _cachedImage;
        private MapMode _cachedMapMode;

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="mapContext">Given MapContext</param>
        public VolatileLayer(MapContext mapContext) : base(mapContext)
        {
        }

        /// <summary>
        /// Paints the layer's content.
        /// </summary>
        /// <param name="graphics">Given graphics.</param>
        /// <param name="drawCycle">Given draw cycle.</param>
        /// <param name="mapMode">The map's MapMode.</param>
        /// <param name="synchro">Synchronic</param>
        protected abstract void PaintLayer(Graphics graphics, long drawCycle, MapMode mapMode, bool synchro);

        /// <summary>
        /// Gets the current layer bounds.
        /// </summary>
        /// <value>The layer bounds.</value>
        public override Bounds LayerBounds
        {
            get
            {
                // While the layer is dynamic, or nothing is cached yet, the bounds come from the
                // features; once frozen, they are the extent the cached image was drawn for.
                if (_dynamic || _cachedMapMode == null)
                    return ServiceBounds;
                else
                    return _cachedMapMode.ScaledExtent;
            }
        }

        /// <summary>
        /// Gets the bounds of the service.
        /// </summary>
        public abstract Bounds ServiceBounds
        {
            get;
        }       

        /// <summary>
        /// Determines whether the layer's cached image will be recalculated after every change in the map's extent.
        /// </summary>
        public bool Dinamic
        {
            get
            {
                return _dynamic;
            }
            set
            {
                _dynamic = value;
            }
        }

        /// <summary>
        /// Gets or sets whether multi threading should be used.
        /// </summary>
        /// <value>
        /// <c>true</c> if multi threading should be used; otherwise, <c>false</c>.
        /// </value>
        public bool EnableMultithreading
        {
            get
            {
                return _enableMultithreading;
            }
            set
            {
                _enableMultithreading = value;
            }
        }
        
        /// <summary>
        /// Refreshes the layer.
        /// </summary>
        public void RefreshLayer()
        {
            // Both cache fields are cleared together, so that Repaint never pairs an image with a
            // map mode it was not drawn for.
            _cachedImage = null;
            _cachedMapMode = null;
            // The index is rebuilt before the repaint request, so the next draw works from the
            // current features.
            Invalidate();
            EmitRequestRepaint();
        }

        ///<summary>
        ///Invalidates this VolatileLayer.
        ///</summary>
        public abstract override void Invalidate();

        /// <summary>
        /// Does the actual painting.
        /// </summary>
        /// <param name="graphics">Given graphics.</param>
        /// <param name="drawCycle">Given draw cycle.</param>
        /// <param name="mapMode">The map's MapMode.</param>
        protected override void RepaintSynchro(Graphics graphics, long drawCycle, MapMode mapMode)
        {
            PaintLayer(graphics, drawCycle, mapMode, true);
        }

        /// <summary>
        /// Does the actual asynchronic painting.
        /// </summary>
        /// <param name="graphics">Given graphics.</param>
        /// <param name="drawCycle">Given draw cycle.</param>
        /// <param name="mapMode">The map's MapMode.</param>
        protected override void Repaint(Graphics graphics, long drawCycle, MapMode mapMode)
        {
            if (IsEmpty)
                return;

            // Discrete views skip the bounds test and the cache, and always paint straight onto
            // the given graphics.
            if (mapMode.View == ViewType.Discrete)
            {
                DrawCoreDiscrete(mapMode, drawCycle, graphics);
                return;
            }

            var bounds = LayerBounds;

            // A null bounds value means the extent is unknown, so the layer is drawn anyway rather
            // than skipped.
            if (bounds != null && !bounds.Intersects(mapMode.ScaledExtent))
                return;

            bool syncro;
            Bitmap currentCachedImage;
            MapMode currentCachedMapMode;

            // The draw-cycle check and both cache fields are read under one lock, so the image and
            // its map mode always come from the same earlier draw.
            lock (DrawCycleLock())
            {
                syncro = IsCurrentDrawing(drawCycle);
                currentCachedImage = _cachedImage;
                currentCachedMapMode = _cachedMapMode;
            }

            // A newer draw cycle has started, so this one returns without painting anything.
            if (!syncro)
                return;

            // The cache is reused when the cached map mode reports it is updated for this mode, or
            // when a non-dynamic layer already holds an image.
            if ((currentCachedMapMode != null && currentCachedImage != null && currentCachedMapMode.IsUpdated(mapMode)) || (!_dynamic && (currentCachedImage != null)))
            {
                lock (DrawCycleLock())
                {
                    // The cycle is checked again inside the lock, because a newer draw may have
                    // started since the snapshot was taken.
                    if (IsCurrentDrawing(drawCycle))
                    {
                        DrawCachedImage(currentCachedImage, currentCachedMapMode, mapMode, graphics);
                    }
                }
            }
            else
            {
                // With no cached image, or with multithreading off, the layer is painted
                // synchronously, so the frame is never left empty.
                if (currentCachedImage == null || !EnableMultithreading)
                {
                    DrawCoreMosaic(mapMode, drawCycle, graphics);
                }
                else
                {
                    // The stale cached image is stretched onto the new extent as a placeholder,
                    // and only when both the old and the new views are mosaic.
                    if (mapMode.View == ViewType.Mosaic &&
                        currentCachedImage != null &&
                        currentCachedMapMode.View == ViewType.Mosaic)
                    {

                        lock (DrawCycleLock())
                        {
                            if (IsCurrentDrawing(drawCycle))
                            {
                                DrawCachedImage(currentCachedImage, currentCachedMapMode, mapMode, graphics);
                            }
                        }

                    }

                    // A null graphics tells DrawCoreMosaic to store the image and request a
                    // repaint, instead of drawing onto a surface that may already be gone.
                    MethodInvoker methodInvoker = delegate { DrawCoreMosaic(mapMode, drawCycle, null); };
                    InvokeOnBackground(methodInvoker, "void VolatileLayer::Draw(Bounds screenExtent, Size screenSize)");
                }
            }            
        }        

        /// <summary>
        /// Draws the layer to the Discrete Image.
        /// </summary>
        /// <param name="mapMode">MapMode.</param>
        /// <param name="drawCycle">Given draw cycle.</param>
        /// <param name="graphics">Graphics.</param>
        private void DrawCoreDiscrete(MapMode mapMode, long drawCycle, Graphics graphics)
        {
            if (!IsCurrentDrawing(drawCycle))
                return;

            // Clearing to transparent keeps the lower layers visible wherever no feature is
            // painted.
            graphics.Clear(Color.Transparent);
            PaintLayer(graphics, drawCycle, mapMode, false);                      

            lock (DrawCycleLock())
            {
                if (!IsCurrentDrawing(drawCycle)) 
                    return;

                // Discrete painting is not cached, so any continuous cache is dropped; otherwise a
                // later continuous draw could reuse an image from before the discrete view.
                _cachedMapMode = null;
                _cachedImage = null;
            }
        }

        /// <summary>
        /// Draws the layer to a new image and caches it.
        /// </summary>
        /// <param name="mapMode">MapMode.</param>
        /// <param name="drawCycle">Given draw cycle.</param>
        /// <param name="graphics">Graphics. If null the layer won't redraw itself, instead it will call EmitRequestRepaint immediately.</param>
        /// <remarks>
        /// It is important to note that the caching of images only works for continuous views.
        /// Non continuous views are suited only for discrete codification.
        /// </remarks>
        private void DrawCoreMosaic(MapMode mapMode, long drawCycle, Graphics graphics)
        {
            if (!IsCurrentDrawing(drawCycle)) 
                return;

            // The bitmap matches the map mode's pixel size, so DrawImageUnscaled at the origin
            // covers the whole view.
            var newImage = new Bitmap(mapMode.Width, mapMode.Height);
            using (Graphics g = Graphics.FromImage(newImage))
            {
                g.Clear(Color.Transparent);
                PaintLayer(g, drawCycle, mapMode, false);
            }

            // PaintLayer can take long, so the cycle is checked again before the finished image is
            // used or stored.
            if (!IsCurrentDrawing(drawCycle)) 
                return;

            var needToRepaint = false;
            lock (DrawCycleLock())
            {
                if (IsCurrentDrawing(drawCycle))
                {
                    if (graphics != null)
                    {
                        // The image is drawn onto the caller's graphics before any rotation, while
                        // it is still in screen orientation.
                        graphics.DrawImageUnscaled(newImage, new System.Drawing.Point(0, 0));                    
                    }
                    else
                    {
                        needToRepaint = true;
                    }

                    if (EnableMultithreading)
                    {
                        // The cached copy is turned back to north-up: East gets 90 degrees, West
                        // 270 and South 180. DrawCachedImage then turns East and West images again
                        // when it draws them.
                        if (!mapMode.IsForcedToDisplayNorthSideUp)
                        {
                            if (mapMode.Orientation == OrientationType.East)
                                newImage.RotateFlip(RotateFlipType.Rotate90FlipNone);

                            else if (mapMode.Orientation == OrientationType.West)
                                newImage.RotateFlip(RotateFlipType.Rotate270FlipNone);

                            else if (mapMode.Orientation == OrientationType.South)
                                newImage.RotateFlip(RotateFlipType.Rotate180FlipNone);
                        }

                        // The map mode and the image are stored together under the lock, keeping
                        // the pair consistent for the snapshot in Repaint.
                        _cachedMapMode = mapMode;
                        _cachedImage = newImage;
                    }
                    else
                    {
                        // With multithreading off, no cache is kept, so every Repaint paints
                        // synchronously.
                        _cachedMapMode = null;
                        _cachedImage = null;
                    }
                }
            }

            // emit request repaint out of the lock to enhance performance and to avoid dead locks
            if (needToRepaint)
            {
                EmitRequestRepaint();
            }
        }

        /// <summary>
        /// Draws the cached image.
        /// </summary>
        /// <param name="currentCachedImage">Cached image</param>
        /// <param name="currentCachedMapMode">MapMode used for caching</param>
        /// <param name="mapMode">Current MapMode</param>
        /// <param name="graphics">Graphics.</param>
        private void DrawCachedImage(Bitmap currentCachedImage, MapMode currentCachedMapMode, MapMode mapMode, Graphics graphics)
        {
            var image = currentCachedImage;
            if (!mapMode.IsForcedToDisplayNorthSideUp)
            {
                if (mapMode.Orientation == OrientationType.West ||
                   mapMode.Orientation == OrientationType.East)
                {
                    // The image is copied before rotating, because RotateFlip changes the bitmap
                    // in place and the cached image must stay as it is.
                    image = new Bitmap(currentCachedImage);
                    image.RotateFlip(RotateFlipType.Rotate90FlipX);
                }
            }

            var cachedExtent = currentCachedMapMode.ScaledExtent;
            // The corners of the cached extent are projected into the current view, so the old
            // image is scaled and moved to where that area now lies on screen.
            var p1 = mapMode.TransformFromPixelPointToScreen(new Geometries.Point(cachedExtent.Left, cachedExtent.Top));
            var p2 = mapMode.TransformFromPixelPointToScreen(new Geometries.Point(cachedExtent.Right, cachedExtent.Bottom));
            // Each coordinate is truncated to int before subtracting. For example, p1 = (10.7,
            // 5.2) and p2 = (110.9, 55.8) give a rectangle at (10, 5) of size 100 by 50.
            var rect = new Rectangle(new System.Drawing.Point((int)p1.X, (int)p1.Y), new System.Drawing.Size((int)p2.X - (int)p1.X, (int)p2.Y - (int)p1.Y));            

            graphics.DrawImage(image, rect, new Rectangle(0, 0, image.Width, image.Height), GraphicsUnit.Pixel);
        }
    }
}

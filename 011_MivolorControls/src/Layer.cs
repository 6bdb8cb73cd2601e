/*
 * Provides the base for a map layer that renders into a private off-screen bitmap and composites
 * it onto the map. PerformRepaint numbers each background render with a draw cycle, draws into a
 * fresh bitmap outside any lock, and swaps that bitmap in only if no newer cycle began in the
 * meantime. Draw copies the buffer to the target, or renders directly when asked for a synchronous
 * draw. Two locks split the work: _drawCycleLock guards the cycle counters and _bufferSemaphore
 * guards the buffer bitmap. Property changes and finished renders are reported through events
 * raised on the calling thread.
 */
using System;
using System.Drawing;
using System.Reflection;
using System.Drawing.Imaging;
using System.Windows.Forms;

namespace Mivolor.Controls
{
    public abstract class Layer : System.ICloneable
    {
        #region MapContext variables

        /// <summary>
        /// Host context supplied by the constructor; Invoke and InvokeOnBackground hand their work
        /// to it.
        /// </summary>
        public readonly MapContext MapContext = null;

        #endregion

        #region private variables

        string _layerName = null;
        int _minimumAllowedZoom;
        int _maximumAllowedZoom;
        /// <summary>
        /// Holds a transparency amount, not an alpha value: 0 draws the layer fully opaque and 255
        /// fully transparent (see Draw).
        /// </summary>
        byte _opacity;

        /// <summary>
        /// Last completed off-screen render. It starts as a 1x1 placeholder until the first
        /// successful PerformRepaint, and it is replaced and disposed only under _bufferSemaphore.
        /// </summary>
        Bitmap _bufferBitmap = new Bitmap(1,1);
        /// <summary>
        /// Guards every read, swap and in-place edit of _bufferBitmap.
        /// </summary>
        object _bufferSemaphore = new object();
        /// <summary>
        /// Number of the newest render started; PerformRepaint increments it under _drawCycleLock.
        /// Any render whose number no longer matches it is stale.
        /// </summary>
        long _currentDrawingCycle = 0;
        /// <summary>
        /// Cycle number of the render most recently committed to the buffer.
        /// </summary>
        long _currentDrawnCycle = 0;
        bool _enabled = true;
        bool _antialised = true;

        BusyStateIndicator _busyStateIndicator;
        /// <summary>
        /// Guards both cycle counters; subclasses reach it through DrawCycleLock.
        /// </summary>
        object _drawCycleLock = new Object();
        bool _RepaintOnDragging = true;
        #endregion
        #region Constructors
        /// <summary>
        /// Sets the default allowed zoom range to 1 through 19 and creates the busy indicator that
        /// is passed along with background invocations.
        /// </summary>
        public Layer(MapContext mapContext)
        {
            MapContext = mapContext;
            _minimumAllowedZoom = 1;
            _maximumAllowedZoom = 19;
            _busyStateIndicator = new BusyStateIndicator();
        }
        #endregion

        #region Virtual methods and properties
        /// <summary>
        /// By default, no custom color is set as background
        /// </summary>
        protected virtual Color BaseColor
        {
            get
            {
                // With Transparent, Draw leaves the target untouched before painting, while
                // PerformRepaint still clears its new bitmap with this color.
                return Color.Transparent;
            }
        }
        #endregion
        #region Abstract Properties and Methods

        public abstract Bounds LayerBounds { get; }

        public abstract bool IsEmpty { get; }

        /// <summary>
        /// Asynchronous render into the fresh bitmap made by PerformRepaint. drawCycle is that
        /// render's number, which an implementation can pass to IsCurrentDrawing to stop early once
        /// it has been superseded.
        /// </summary>
        protected abstract void Repaint(Graphics graphics, long drawCycle, MapMode mapMode);
        /// <summary>
        /// Synchronous render straight onto the caller's Graphics, used by Draw when sync is true.
        /// It always receives drawCycle -1, which IsCurrentDrawing treats as current.
        /// </summary>
        protected abstract void RepaintSynchro(Graphics graphics, long drawCycle, MapMode mapMode);


        /// <summary>
        /// A Layer that uses caches has to invalidate the caches here
        /// </summary>
        public abstract void Invalidate();

        /// <summary>
        /// A Layer that uses caches has to clear all caches of the copy here
        /// </summary>
        public abstract object Clone();

        #endregion    

        #region Internal properties

        public int MinimumAllowedZoom
        {
            get { return _minimumAllowedZoom; }
            // Unlike SetAllowedZoomValues, these setters raise no ChangedLayer event.
            set
            {
                if (_minimumAllowedZoom != value)
                {
                    _minimumAllowedZoom = value;
                }
            }
        }

        public int MaximumAllowedZoom
        {
            get { return _maximumAllowedZoom; }
            set
            {
                if (_maximumAllowedZoom != value)
                {
                    _maximumAllowedZoom = value;
                }
            }
        }

        public bool ApplyAntialiasing
        {
            get { return _antialised; }
            set
            {
                _antialised = value;
            }
        }

        public string LayerName
        {
            get { return _layerName; }
            // Renaming raises ChangedLayer even when the new name equals the old one.
            set { _layerName = value; EmitLayerChange(); }
        }
        public bool Enabled
        {
            get { return _enabled; }
            // Enabling requests a repaint. Disabling enters and immediately leaves the buffer
            // lock, so it waits for any Draw, buffer swap or ShiftBuffer in progress to finish
            // before BufferChangedLayer is raised.
            set { _enabled = value; if (_enabled) { EmitRequestRepaint(); return; } lock (_bufferSemaphore) { } EmitBufferChanged(); }
        }

        public byte Opacity
        {
            get { return _opacity; }
            set
            {
                // Only an actual change raises BufferChangedLayer. No repaint is requested here;
                // the new value takes effect the next time Draw composites the buffer.
                if (_opacity != value)
                {
                    _opacity = value;
                    EmitBufferChanged();
                }
            }
        }

        public BusyStateIndicator BusyStateIndicator
        {
            get { return _busyStateIndicator; }
        }

        public bool RepaintOnDragging
        {
            get { return _RepaintOnDragging; }
            set { _RepaintOnDragging = value; }
        }
        #endregion

        #region Public events

        public event LayerEventHandler LayerRepaintRequested;

        public event LayerEventHandler BufferChangedLayer;

        public event LayerEventHandler ChangedLayer;



        #endregion

        #region Internal events
        internal event CenterOnRectangleEventHandler CenterOnRectangle;
        #endregion

        #region Emit functions

        /// <summary>
        /// Each Emit method raises its event synchronously on the calling thread and does nothing
        /// when no handler is attached.
        /// </summary>
        public void EmitRequestRepaint()
        {
            if (LayerRepaintRequested != null)
                LayerRepaintRequested(this, new LayerEventArgs(this));
        }

        private void EmitBufferChanged()
        {
            if (BufferChangedLayer != null)
                BufferChangedLayer(this, new LayerEventArgs(this));
        }

        public void EmitLayerChange()
        {
            if (ChangedLayer != null)
                ChangedLayer(this, new LayerEventArgs(this));
        }

        public void EmitCenterOnRectangle(Bounds bounds)
        {
            if (this.CenterOnRectangle != null)
                this.CenterOnRectangle(this, new CenterOnRectangleEventArgs(bounds));
        }
        #endregion
        /// <summary>
        /// Center on Rectangle and zoom fit on that rectangle
        /// </summary>
        public void FitToScreen()
        {
            // Unlike EmitCenterOnRectangle, this takes the area from LayerBounds and skips the
            // event when the layer reports null bounds.
            Bounds bounds = this.LayerBounds;
            if (bounds != null && this.CenterOnRectangle != null)
                this.CenterOnRectangle(this, new CenterOnRectangleEventArgs(bounds));
        }

        #region internal or protected methods

        /// <summary>
        /// Both limits are replaced together. ChangedLayer fires once, and only when at least one
        /// limit differs from its current value.
        /// </summary>
        public void SetAllowedZoomValues(int minimumZoom, int maximumZoom)
        {
            if (_minimumAllowedZoom != minimumZoom || _maximumAllowedZoom != maximumZoom)
            {
                _minimumAllowedZoom = minimumZoom;
                _maximumAllowedZoom = maximumZoom;

                EmitLayerChange();
            }
        }

        #region Drawing functions

        /// <summary>
        /// This method is opened to the end user. For implementors wanting to inherit from
        /// this class, see the methods Repaint.
        /// </summary>
        /// <param name="graphics">The Graphics object to paint to</param>
        /// <param name="mapMode">The MapMode that should be used when painting</param>
        internal void Draw(Graphics graphics, MapMode mapMode, bool sync)
        {
            // imageAttributes stays null when opacity is 0, which selects the plain copy paths
            // below.
            ImageAttributes imageAttributes = null;
            ColorMatrix colorMatrix;

            if (_opacity > 0)
            {
                colorMatrix = new ColorMatrix();
                // Scales the alpha channel by (255 - opacity) / 255. For example, opacity 51 gives
                // 204/255 = 0.8, so the layer draws at 80% alpha.
                colorMatrix.Matrix33 = ((float)(255 - _opacity) / 255);
                imageAttributes = new ImageAttributes();
                imageAttributes.SetColorMatrix(colorMatrix, ColorMatrixFlag.Default, ColorAdjustType.Bitmap);
            }
            Color c = this.BaseColor;
            // A non-transparent base color clears the whole target surface, not just this layer's
            // area.
            if (c != Color.Transparent)
            {
                graphics.Clear(c);
            }
            if (sync)
            {
                // An empty layer draws nothing, although the base color clear above has already
                // happened.
                if (!IsEmpty)
                {

                    if (imageAttributes == null)
                    {
                        RepaintSynchro(graphics, -1, mapMode);//synchronous
                    }
                    else
                    {

                        // ImageAttributes take effect only when drawing an image. The layer is
                        // therefore rendered first to a temporary bitmap from mapMode and then
                        // composited through the color matrix.
                        Bitmap temp = mapMode.CreateBitmap();
                        using (Graphics graph = Graphics.FromImage(temp))
                        {
                            graph.Clear(this.BaseColor);
                            RepaintSynchro(graph, -1, mapMode);
                        }
                        graphics.DrawImage(temp, new Rectangle(0, 0, temp.Width, temp.Height), 0, 0, temp.Width, temp.Height, GraphicsUnit.Pixel, imageAttributes);
                        temp.Dispose();
                    }
                }
            }
            else
            {
                // Holding the buffer lock stops PerformRepaint and ShiftBuffer from replacing or
                // editing the bitmap during the copy.
                lock (_bufferSemaphore)
                {
                    if (imageAttributes != null)
                    {
                        // Copies the top-left mapMode.Width by mapMode.Height region of the buffer
                        // through the opacity matrix.
                        graphics.DrawImage(_bufferBitmap, new Rectangle(0, 0, mapMode.Width, mapMode.Height), 0, 0, mapMode.Width, mapMode.Height, GraphicsUnit.Pixel, imageAttributes);
                    }
                    else
                    {
                        // Without opacity, the buffer is drawn at its own size from the origin.
                        graphics.DrawImage(_bufferBitmap, 0, 0);
                    }
                }
            }
        }



        /// <summary>
        /// Renders a complete new frame off-screen and commits it only if it is still the latest.
        /// Calls may overlap: if cycle 7 starts while cycle 6 is still drawing, cycle 6 fails the
        /// check below and its bitmap is disposed, leaving cycle 7's result.
        /// </summary>
        internal void PerformRepaint(MapMode mapMode)
        {
            long drawCycle;
            try
            {
                Bitmap bmp = null;
                lock (_drawCycleLock)
                {
                    try
                    {
                        // If allocation fails, the code logs the size and memory total, runs a
                        // generation-0 collection and retries once.
                        bmp = new Bitmap(mapMode.Width, mapMode.Height);

                    }
                    catch (Exception ex)
                    {
                        ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "#1 PerformRepaint Exception, Mapmode width-height: " + mapMode.Width + "-" + mapMode.Height + " Exception:" + ex.ToString());
                        ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "GC GetTotalMemory: " + System.GC.GetTotalMemory(false));
                        System.GC.Collect(0);

                        try
                        {
                            bmp = new Bitmap(mapMode.Width, mapMode.Height);

                        }
                        catch (Exception ex2)
                        {
                            ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "#2 PerformRepaint Exception, Second chance for PerformRepaint, FAILS Mapmode width-height: " + mapMode.Width + "-" + mapMode.Height + " Exception:" + ex2.ToString());
                            ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "GC GetTotalMemory: " + System.GC.GetTotalMemory(true));
                            // If the retry also fails, the counter still advances, which makes any
                            // older render in progress stale, and the buffer is left unchanged.
                            _currentDrawingCycle++;
                            drawCycle = _currentDrawingCycle;
                            return;
                        }
                    }
                    _currentDrawingCycle++;
                    drawCycle = _currentDrawingCycle;
                }
                // Drawing happens outside both locks, so a slow Repaint neither blocks Draw nor
                // stops new cycles from being numbered.
                using (Graphics graph = Graphics.FromImage(bmp))
                {
                    graph.Clear(this.BaseColor);
                    Repaint(graph, drawCycle, mapMode);
                }
                bool flag = false;

                lock (_drawCycleLock)
                {
                    // Commits only when no newer PerformRepaint has begun since this cycle was
                    // numbered.
                    if (_currentDrawingCycle == drawCycle)
                    {
                        _currentDrawnCycle = drawCycle;
                        lock (_bufferSemaphore)
                        {
                            // The old buffer is disposed under the buffer lock, so Draw never
                            // reaches a disposed bitmap.
                            _bufferBitmap.Dispose();
                            _bufferBitmap = bmp;
                        }
                        flag = true;
                    }
                }
                // The event is raised after both locks are released; a discarded frame is disposed
                // instead.
                if (flag)
                    EmitBufferChanged();
                else
                    bmp.Dispose();
            }
            catch (Exception ex)
            {
                // Any failure, including one thrown by Repaint, is logged and swallowed, and the
                // previous buffer stays in place.
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "PerformRepaint Exception: " + ex.ToString());
            }
        }
        /// <summary>
        /// Moves the buffered image by offset in place, without a re-render. Coordinates are
        /// truncated to int: with offset (10, -5) the content moves 10 pixels right and 5 up, and
        /// the uncovered strip stays transparent until the next repaint.
        /// </summary>
        internal void ShiftBuffer(XY offset)
        {
            Bitmap oldBitmap;
            lock (_bufferSemaphore)
            {
                // The copy keeps the old pixels, because the original is cleared before it is
                // drawn onto.
                oldBitmap = new Bitmap(_bufferBitmap);
                using (Graphics graph = Graphics.FromImage(_bufferBitmap))
                {
                    graph.Clear(Color.Transparent);
                    graph.DrawImageUnscaled(oldBitmap, (int)offset.X, (int)offset.Y);
                }
                oldBitmap.Dispose();
            }
        }
        #endregion

        /// <summary>
        /// Performs the initialization that is not nessesarily done in the constructor
        /// </summary>
        public virtual void Initialize()
        {

        }

        public virtual void Uninitialize()
        {
        }

        #endregion

        #region Protected methods

        /// <summary>
        /// -1 marks a synchronous draw and always counts as current. Any other value is current
        /// only while it equals the newest started cycle.
        /// </summary>
        protected bool IsCurrentDrawing(long drawCycle)
        {
            if (drawCycle == -1)
                return true;
            lock (_drawCycleLock)
            {
                return drawCycle == _currentDrawingCycle;
            }
        }

        /// <summary>
        /// Lets subclasses hold the same lock that guards the cycle counters.
        /// </summary>
        protected object DrawCycleLock()
        {
            return _drawCycleLock;
        }

        #region Invocations, i.e. start methods on main GUI thread and background threads
        /// <summary>
        /// Invoke a method on the main GUI thread
        /// </summary>
        /// <param name="method">The method to invoke on the main GUI thread</param>
        public void Invoke(MethodInvoker method)
        {
            MapContext.Invoke(method);
        }

        /// <summary>
        /// Invoke a method on a background thread
        /// 
        /// Will set MapContext.Status to Busy while busy
        /// </summary>
        /// <param name="method">The method to invoke on the background thread</param>
        /// <param name="invocationDetails">String with some descriptive text that is used when tracing problems</param>
        protected void InvokeOnBackground(MethodInvoker method, string invocationDetails)
        {
            // Passes this layer's BusyStateIndicator along with the method and its description.
            MapContext.InvokeOnBackground(method, _busyStateIndicator, invocationDetails);
        }
        #endregion
        #endregion
    }
}

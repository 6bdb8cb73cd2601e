using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Mivolor.Controls.Geometries;
using Point = Mivolor.Controls.Geometries.Point;

namespace Mivolor.Controls
{
    /// <summary>
    /// The button to draw a point.
    /// </summary>
    public class DrawPointMapButton : IMapButton
    {
        #region Constructors

        /// <summary>
        /// Construct the tool with a specified map
        /// </summary>
        /// <param name="map"></param>
        public DrawPointMapButton(Map map)
        {
            _map = map;
            // Double clicks go through the same handler, so each click of a double click can drop
            // its own point.
            _map.MapClick += OnMapClick;
            _map.MapDoubleClick += OnMapClick;
        }

        #endregion

        #region Fields

        private bool _pressed;
        private Map _map;
        private VectorLayer _layer;
        private DrawPointEventHandler drawPointEventHandler;
        private DrawPointEventHandler drawPointInvalidateCurrentOperationEventHandler;
        private InvalidDrawingHandler invalidDrawingEventHandler;

        #endregion

        #region Events

        /// <summary>
        /// The DrawingPointEvent event which identifies a point was dropped.
        /// </summary>
        public event DrawPointEventHandler DrawPointEvent
        {
            // Custom accessors keep plain delegate fields, which the private methods test for null
            // before invoking.
            add { drawPointEventHandler = (DrawPointEventHandler) Delegate.Combine(drawPointEventHandler, value); }
            remove
            {
                drawPointEventHandler = (DrawPointEventHandler) Delegate.Remove(drawPointEventHandler, value);
            }
        }

        /// <summary>
        /// The DrawingPointClickInvalidateCurrentOperationEvent event.
        /// </summary>
        public event DrawPointEventHandler DrawPointInvalidateCurrentOperationEventHandler
        {
            add
            {
                drawPointInvalidateCurrentOperationEventHandler = (DrawPointEventHandler) Delegate.Combine(
                    drawPointInvalidateCurrentOperationEventHandler, value);
            }
            remove
            {
                drawPointInvalidateCurrentOperationEventHandler = (DrawPointEventHandler) Delegate.Remove(
                    drawPointInvalidateCurrentOperationEventHandler, value);
            }
        }

        /// <summary>
        /// The InvalidDrawing event. This event occurs when the user tried to
        /// draw a point on a layer that is not enabled.
        /// </summary>
        public event InvalidDrawingHandler InvalidDrawingEvent
        {
            add
            {
                invalidDrawingEventHandler = (InvalidDrawingHandler) Delegate.Combine(invalidDrawingEventHandler,
                                                                                      value);
            }
            remove
            {
                invalidDrawingEventHandler = (InvalidDrawingHandler) Delegate.Remove(invalidDrawingEventHandler, value);
            }
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Gets the map which this belongs to
        /// </summary>
        public Map Map
        {
            get { return _map; }
        }

        /// <summary>
        /// Gets or sets the Vector layer where the points will be drawin
        /// </summary>
        public VectorLayer VectorLayer
        {
            get { return _layer; }
            set
            {
                // Listeners are told of the cancel before the layer changes, while the old layer
                // is still current.
                InvalidateCurrentOperation();
                _layer = value;
            }
        }

        /// <summary>
        /// A way to set a symbol for the drawn points
        /// it is generally not good to expect all drawn points to the same, because 
        /// symbols are generally set for a layer and not individual feature. Use this functionality 
        /// with caution
        /// </summary>
        public List<Symbol> Symbols { get; set; }

        #endregion

        #region Public Methods

        /// <summary>
        /// Called when the activity should stop using a map.
        /// </summary>
        public override void UnregisterMap()
        {
            // Must be called before the button is discarded, because the map's events hold a
            // reference to it.
            _map.MapClick -= OnMapClick;
            _map.MapDoubleClick -= OnMapClick;
        }

        /// <summary>
        /// Gets or sets if the button is pressed currently.
        /// </summary>
        public override bool Pressed
        {
            get { return _pressed; }
            set
            {
                _pressed = value;
                if (!_pressed)
                {
                    // Releasing the button cancels any pending operation before PressedChanged is
                    // raised.
                    InvalidateCurrentOperation();
                }
                OnPressedChanged(new EventArgs());
            }
        }

        /// <summary>
        /// The cursor for the Map.
        /// </summary>
        public override Cursor MapCursor
        {
            get
            {
                // The no-entry cursor shows whenever no layer is set or the layer is disabled,
                // matching the cases where a click draws nothing.
                if(_map != null && _layer != null && _layer.Enabled)
                    return Cursors.Cross;
                return Cursors.No;
            }
        }

        /// <summary>
        /// Cancels the current drawing operation.
        /// </summary>
        public override void InvalidateCurrentOperation()
        {
            // With no map or layer there is no operation to cancel and no event is raised.
            if (_map == null || _layer == null)
                return;
            if (drawPointInvalidateCurrentOperationEventHandler != null)
                drawPointInvalidateCurrentOperationEventHandler(this, new DrawPointEventArgs(null, null));
        }

        #endregion

        #region Private Methods

        private void OnMapClick(object sender, MapMouseEventArgs e)
        {
            // Only the left button draws; other buttons are ignored without raising any event.
            if (e.ChangedButton != MouseButton.Left) return;
            if (!_pressed || _map == null || _layer == null) return;

            // A click on a disabled layer raises InvalidDrawingEvent instead of adding a feature.
            if (!_layer.Enabled)
            {
                if (invalidDrawingEventHandler != null)
                    invalidDrawingEventHandler(this, new EventArgs());
                return;
            }
            // A null result means the click could not be converted, and nothing is drawn.
            Point point = _map.MapMode.TransformFromScreenToPixelPointAndWorldPoint(e.Location);

            if (point != null)
            {
                var feature = new Feature(point);

                // if there is a symbol then we'll use that otherwise the feataure will use the layer's symbol
                if (Symbols != null && Symbols.Count > 0)
                    feature.Symbols = Symbols;
                    
                // New FIDs continue from the highest existing one, so with FIDs 3, 7 and 5 the new
                // point gets 8. An empty layer keeps the feature's default FID.
                if (_layer.Collection.Count > 0)
                {
                    int max = _layer.Collection.Max(l => l.Geometry.FID);
                    feature.Geometry.FID = max + 1;
                }
                _layer.AddFeature(feature);

                var args = new DrawPointEventArgs(feature, point);
                if (drawPointEventHandler != null)
                    drawPointEventHandler(this, args);

                // Bounds are recomputed after handlers run, so a handler that changes the feature
                // is included before the repaint.
                _layer.UpdateBounds();
                _layer.Invalidate();
                _layer.EmitRequestRepaint();
            }
        }

        #endregion
    }
}

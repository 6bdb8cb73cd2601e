/*
 * Lets the user place point features on a vector layer by left-clicking the map while the button
 * is pressed. Map click and double-click events both route to OnMapClick. That handler converts
 * the screen location to a map point, gives the feature the configured symbols and the next free
 * FID, adds it, raises DrawPointEvent and then redraws the layer. Releasing the button or swapping
 * the layer raises the invalidate event with null arguments. A click on a disabled layer raises
 * InvalidDrawingEvent instead of drawing.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Windows.Forms;

using Fentafen.Mivolor;
using Fentafen.Mivolor.Geometries;
using Fentafen.Mivolor.Layers.Vector;

namespace Fentafen.Mivolor.Controls
{
    public class DrawPointMapButton : IMapButton
    {
        #region Variables

        private bool _pressed = false;
        private Map _map = null;
        private VectorLayer _layer = null;

        #endregion

        #region Event

        #region DrawPointEvent

        public event DrawPointEventHandler DrawPointEvent;

        #endregion

        #region DrawPointInvalidateCurrentOperationEventHandler

        public event DrawPointEventHandler DrawPointInvalidateCurrentOperationEventHandler;

        #endregion

        #region InvalidDrawingEvent

        public event InvalidDrawingHandler InvalidDrawingEvent;

        #endregion

        #endregion

        #region Constructor(s)

        public DrawPointMapButton(Map map)
        {
            _map = map;
            _map.MapClick += new Controls.MapMouseEventHandler(OnMapClick);
            _map.MapDoubleClick += new Controls.MapMouseEventHandler(OnMapClick);
        }

        #endregion

        #region Properties

        public Map Map
        {
            get
            {
                return _map;
            }
        }

        /// <summary>
        /// Invalidation runs before the swap, so it refers to the outgoing layer and raises nothing
        /// when that layer is null.
        /// </summary>
        public VectorLayer VectorLayer
        {
            get
            {
                return _layer;
            }
            set
            {
                this.InvalidateCurrentOperation();
                _layer = value;
            }
        }

        /// <summary>
        /// Applied to new features only when the list is non-null and non-empty; otherwise each
        /// Feature keeps its own symbols.
        /// </summary>
        public List<Symbol> Symbols { get; set; }

        #endregion

        #region Methods

        #region IMapTool Members

        public override void UnregisterMap()
        {
            _map.MapClick -= new Controls.MapMouseEventHandler(OnMapClick);
            _map.MapDoubleClick -= new Controls.MapMouseEventHandler(OnMapClick);
        }

        #endregion

        #region IMapButton Members

        /// <summary>
        /// Releasing the button clears any current operation. PressedChanged is raised on every
        /// assignment, even when the value is unchanged.
        /// </summary>
        public override bool Pressed
        {
            get
            {
                return _pressed;
            }
            set
            {
                _pressed = value;

                if (_pressed == false)
                    this.InvalidateCurrentOperation();

                this.OnPressedChanged(new EventArgs());
            }
        }

        /// <summary>
        /// Shows the cross only when a point could actually be drawn: the map and layer are set and
        /// the layer is enabled.
        /// </summary>
        public override Cursor MapCursor
        {
            get
            {
                if ((_map != null) && (_layer != null) && (_layer.Enabled))
                    return Cursors.Cross;
                else
                    return Cursors.No;
            }
        }

        public override void InvalidateCurrentOperation()
        {
            if ((_map == null) || (_layer == null))
                return;
            // DrawPointEventArgs carries a null feature and point here, meaning no point is in
            // progress.
            if (DrawPointInvalidateCurrentOperationEventHandler != null)
                this.DrawPointInvalidateCurrentOperationEventHandler(this, new DrawPointEventArgs(null, null));
        }

        #endregion

        /// <summary>
        /// Ignores buttons other than left, and does nothing unless the button is pressed and both
        /// a map and a layer are set.
        /// </summary>
        private void OnMapClick(object sender, MapMouseEventArgs e)
        {
            if (e.ChangedButton != MouseButton.Left)
                return;
            if ((_pressed == false) || (_map == null) || (_layer == null))
                return;
            if (_layer.Enabled == false)
            {
                if (this.InvalidDrawingEvent != null)
                    this.InvalidDrawingEvent(this, new EventArgs());
                return;
            }
            Geometries.Point location = e.Location.TransformPoint(_map);
            if (location != null)
            {
                Feature feature = new Feature(location);


                if (Symbols != null && Symbols.Count > 0) 
                    feature.Symbols = Symbols;


                // The FID is one above the highest in the layer; for example, existing FIDs 3 and
                // 7 give 8. An empty layer leaves the feature's default FID.
                if (_layer.Collection.Count > 0)
                {
                    int max = _layer.Collection.Max(l => l.Geometry.FID);
                    feature.Geometry.setFID(max + 1);
                }

                _layer.AddFeature(feature);
                DrawPointEventArgs arguments = new DrawPointEventArgs(feature, location);
                // Raised after the feature is added and before Draw, so any features added by
                // handlers are included in the redraw.
                if (this.DrawPointEvent != null)
                    DrawPointEvent(this, arguments);
                _layer.Draw();
            }
        }

        #endregion
    }
}

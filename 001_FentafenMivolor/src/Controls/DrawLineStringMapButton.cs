/*
 * Draws line-string features on a vector layer from map mouse events while the tool is pressed. A
 * left click starts or extends the open line. Mouse moves drag a trailing rubber-band vertex that
 * sits at the end of the vertex list. A double click, or an event handler marking a click as
 * final, closes the line. The open feature is held in _currentFeature and _currentFeatures, which
 * InvalidateCurrentOperation deletes from the layer; every feature the tool adds, copies included,
 * is also kept in _allFeatures so DeleteFeatures can remove them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Fentafen.Mivolor.Collections;
using Fentafen.Mivolor.Geometries;
using Fentafen.Mivolor.Layers.Vector;
using Fentafen.Mivolor.Tools;

namespace Fentafen.Mivolor.Controls {
    public class DrawLineStringMapButton : IMapButton {
        private bool _pressed = false;
        private readonly Map _map = null;
        private VectorLayer _layer = null;
        /// <summary>
        /// The line being drawn, or null when no line is open; while open, its last vertex is the
        /// moving rubber-band point.
        /// </summary>
        private Feature _currentFeature = null;
        /// <summary>
        /// Features of the open line only; cleared when a line is finished, so
        /// InvalidateCurrentOperation deletes unfinished work and leaves finished lines in the
        /// layer.
        /// </summary>
        private readonly List<Feature> _currentFeatures = new List<Feature>();
        /// <summary>
        /// Every feature added by clicks or copies, kept until DeleteFeatures removes them from the
        /// layer.
        /// </summary>
        private readonly List<Feature> _allFeatures = new List<Feature>(); 

        /// <summary>
        /// Raised on each click that leaves at least two vertices, and when a double click finishes
        /// the line.
        /// </summary>
        public event DrawLineStringEventHandler DrawLineStringEvent;
        /// <summary>
        /// Raised on each mouse move with the line minus its rubber-band vertex, and on clicks that
        /// extend the line.
        /// </summary>
        public event DrawLineStringEventHandler MoveLineStringEvent;
        /// <summary>
        /// Raised with a null point and the final flag set, just before an open line is removed
        /// from the layer.
        /// </summary>
        public event DrawLineStringEventHandler DrawLineStringInvalidateCurrentOperationEventHandler;
        /// <summary>
        /// Raised instead of drawing when a click or double click lands while the layer is
        /// disabled.
        /// </summary>
        public event InvalidDrawingHandler InvalidDrawingEvent;

        /// <summary>
        /// Subscribes to click, move and double click; the handlers do nothing until Pressed is set
        /// and a layer is assigned.
        /// </summary>
        public DrawLineStringMapButton(Map map) {
            _map = map;
            _map.MapClick += new MapMouseEventHandler(OnMapClick);
            _map.MapMove += new MapMouseEventHandler(OnMapMove);
            _map.MapDoubleClick += new MapMouseEventHandler(OnMapDoubleClick);
        }

        /// <summary>
        /// Same as the other constructor, but a false doubleClickAllowed leaves double clicks
        /// unhandled, so a line can then be finished only by a handler marking a click as final.
        /// </summary>
        public DrawLineStringMapButton(Map map, bool doubleClickAllowed) {
            _map = map;
            _map.MapClick += new MapMouseEventHandler(OnMapClick);
            _map.MapMove += new MapMouseEventHandler(OnMapMove);
            if (doubleClickAllowed) {
                _map.MapDoubleClick += new MapMouseEventHandler(OnMapDoubleClick);
            }
        }

        #region Properties
        public Map Map {
            get { return _map; }
        }
        public VectorLayer VectorLayer {
            get { return _layer; }
            set {
                // The open line belongs to the old layer, so it is removed from that layer before
                // the new one is stored.
                InvalidateCurrentOperation();
                _layer = value;
            }
        }
        internal Feature CurrentFeature {
            get { return _currentFeature; }
            set { _currentFeature = value; }
        }

        public List<Feature> CurrentFeatures {
            get { return _currentFeatures; }
        }
        protected List<Feature> AllFeatures {
            get { return _allFeatures; }
        }

        #endregion Properties
        #region Overrides
        #region Abstract methods
        /// <summary>
        /// Removing a handler that was never added, as with double click from the second
        /// constructor, has no effect, and a new delegate over the same method matches the one that
        /// was added.
        /// </summary>
        public override void UnregisterMap() {
            _map.MapClick -= new MapMouseEventHandler(OnMapClick);
            _map.MapDoubleClick -= new MapMouseEventHandler(OnMapDoubleClick);
            _map.MapMove -= new MapMouseEventHandler(OnMapMove);
        }
        public override bool Pressed {
            get {
                return _pressed;
            }
            set {
                _pressed = value;
                // Releasing the tool discards any unfinished line; the state change is reported
                // only when a map exists.
                if (!_pressed) {
                    InvalidateCurrentOperation();
                }
                OnPressedChanged(new EventArgs());
                if (this.Map != null) {
                    OnToolStateChanged(Pressed ? ToolStates.ToolPressed : ToolStates.ToolNotPressed);
                }
            }
        }
        public override Cursor MapCursor {
            get {
                if (_map != null && _layer != null && _layer.Enabled) {
                    return Cursors.Cross;
                } else {
                    return Cursors.No;
                }
            }
        }
        public override void InvalidateCurrentOperation() {
            // There is nothing to undo unless a line is open on a layer.
            if (_map == null || _layer == null || _currentFeature == null) {
                return;
            }

            // Listeners see the open feature while it is still in the layer, before it is deleted.
            if (DrawLineStringInvalidateCurrentOperationEventHandler != null) {
                DrawLineStringInvalidateCurrentOperationEventHandler(this, new DrawLineStringEventArgs(_currentFeature, null,true));
            }
            _currentFeature = null;
            if (_currentFeatures.Count > 0) {
                foreach (Feature currFeature in _currentFeatures) {
                    if (_layer.Contains(currFeature)) {
                        _layer.DeleteFeature(currFeature);
                    }
                }
                _currentFeatures.Clear();
            }

            // Redraw so the removed line disappears from the map.
            _layer.Draw();
        }
        #endregion
        #endregion Overrides
        #region EventHandlers
        /// <summary>
        /// First click at A: a new feature gets vertex A plus a copy of A as the rubber band,
        /// giving 2 vertices and FirstPointPicked. A later click at B replaces the rubber band with
        /// B and raises the events. If the click is not final, B is appended again as the new
        /// rubber band, giving 3 vertices and SecondPointPicked.
        /// </summary>
        private void OnMapClick(object sender, MapMouseEventArgs e) {
            if (e.ChangedButton != MouseButton.Left) {
                return;
            }
            if (!_pressed || _map == null || _layer == null || !IsToolAvailable()) {
                return;
            }
            // A disabled layer is reported rather than drawn on; the event fires even when no line
            // is open.
            if (!_layer.Enabled) {
                if (InvalidDrawingEvent != null) {
                    InvalidDrawingEvent(this, new EventArgs());
                }
                return;
            }
            Point p = GetMapClickPoint(e).TransformPoint(_map, null);
            if (p != null) {
                #region Initialize and set necessary members
                LineString currentLineString = null;
                bool addNewLineString = false;
                if (_currentFeature == null) {
                    currentLineString = new LineString();
                    _currentFeature = new Feature(currentLineString);
                    if(LinePen != null && LinePen.Count > 0)
                    {
                        _currentFeature.Pens = LinePen;
                    }
                    addNewLineString = true;
                } else {
                    // Remove the mousemove point
                    currentLineString = _currentFeature.Geometry as LineString;
                    currentLineString.Vertices.RemoveAt(currentLineString.Vertices.Count - 1);
                }
                currentLineString.Vertices.Add(p);
                currentLineString.UpdateBounds();  // Update feature's and layer bounds
                _layer.UpdateBounds();
                #endregion Initialize and set necessary members
                if (addNewLineString) {
                    // Add the recently created LineString feature to the layer
                    if (_layer.Collection.Count > 0) {
                        // A new feature takes one more than the highest FID in the layer; on an
                        // empty layer the geometry keeps the FID it was created with.
                        int maxFID = _layer.Collection.Max((Feature l) => l.Geometry.FID);
                        _currentFeature.Geometry.setFID(maxFID + 1);
                    }
                    _layer.AddFeature(_currentFeature);
                    // The feature is added to the layer only on the first click; later clicks
                    // change its geometry in place.
                    _currentFeatures.Add(_currentFeature);
                    _allFeatures.Add(_currentFeature);
                }
                if (currentLineString.Vertices.Count > 1) {
                    #region The current linestring must be updated
                    // Both events share this args object, and IsFinalPoint is read after they
                    // return, so its value at that point decides whether the line continues.
                    DrawLineStringEventArgs arg = new DrawLineStringEventArgs(_currentFeature, p,false);
                    if (MoveLineStringEvent != null) {
                        MoveLineStringEvent(this, arg);
                    }
                    if (DrawLineStringEvent != null) {
                        DrawLineStringEvent(this, arg);
                    }

                    if (!arg.IsFinalPoint) {
                        // Append a fresh rubber-band vertex at the click point for the next mouse
                        // move to replace.
                        currentLineString.Vertices.Add(p);
                        currentLineString.UpdateBounds();  // // Update feature's and layer bounds
                        _layer.UpdateBounds();
                    } else {
                        // A final point ends the line without a rubber-band vertex; the feature
                        // stays in the layer and in _allFeatures.
                        _currentFeature = null;
                        _currentFeatures.Clear();
                    }

                    #endregion The current linestring must be updated
                } else {
                    // Only the first click of a line reaches here: the vertex is doubled, so one
                    // copy stays fixed and the other follows the mouse.
                    currentLineString.Vertices.Add(p);
                    currentLineString.UpdateBounds();  // // Update feature's and layer bounds
                    _layer.UpdateBounds();
                }
                _layer.Draw();
                // Counts include the rubber-band vertex, so 2 means one fixed point and 3 means
                // two.
                if (currentLineString.Vertices.Count == 2) {
                    OnToolStateChanged(ToolStates.FirstPointPicked);
                } else if(currentLineString.Vertices.Count == 3) {
                    OnToolStateChanged(ToolStates.SecondPointPicked);
                }
            }
        }
        private void OnMapMove(object sender, MapMouseEventArgs e) {
            // Needs an open line and an enabled layer; unlike clicks, a disabled layer raises no
            // InvalidDrawingEvent here.
            if (!_pressed || _map == null || _layer == null || !_layer.Enabled || _currentFeature == null || !IsToolAvailable()) {
                return;
            }
            LineString currentLineString = _currentFeature.Geometry as LineString;
            Point mouseMove = GetMapMovePoint(e).TransformPoint(_map, currentLineString.Vertices[currentLineString.Vertices.Count - 1]);
            if (mouseMove != null) {
                // The rubber band is taken off before the event, so listeners see only the fixed
                // vertices, and is then put back at the new position.
                currentLineString.Vertices.RemoveAt(currentLineString.Vertices.Count - 1);
                if (MoveLineStringEvent != null) {
                    MoveLineStringEvent(this, new DrawLineStringEventArgs(_currentFeature, mouseMove,false));
                }
                currentLineString.Vertices.Add(mouseMove);
                currentLineString.UpdateBounds();  // Update feature's and layer bounds
                _layer.UpdateBounds();
                _layer.Draw();
            }
        }
        /// <summary>
        /// Ends the open line by dropping the trailing vertex. If at least two vertices remain, the
        /// line is reported as final and released. With only one, the vertex is restored, so a line
        /// needs two fixed points to finish.
        /// </summary>
        private void OnMapDoubleClick(object sender, MapMouseEventArgs e) {
            if (e.ChangedButton != MouseButton.Left) {
                return;
            }
            if (!_pressed || _map == null || _layer == null || !IsToolAvailable()) {
                return;
            }
            if (!_layer.Enabled) {
                if (InvalidDrawingEvent != null) {
                    InvalidDrawingEvent(this, new EventArgs());
                }
                return;
            }

            if (_currentFeature == null) {
                return;
            }
            // Uses e.Location directly rather than the GetMapClickPoint hook.
            Point p = e.Location.TransformPoint(_map, null);
            if (p != null) {
                LineString currentLineString = _currentFeature.Geometry as LineString;
                currentLineString.Vertices.RemoveAt(currentLineString.Vertices.Count - 1);
                if (currentLineString.Vertices.Count > 1) {
                    if (DrawLineStringEvent != null) {
                        DrawLineStringEvent(this, new DrawLineStringEventArgs(_currentFeature, p,true));
                    }
                    _currentFeature = null;
                    _currentFeatures.Clear();
                } else {
                    currentLineString.Vertices.Add(p);
                    currentLineString.UpdateBounds();  // Update feature's and layer bounds
                    _layer.UpdateBounds();
                }
                _layer.Draw();
            }
        }
        #endregion EventHandlers
        #region Application specific overridabe methods
        /// <summary>
        /// Hooks for subclasses: when IsToolAvailable returns false, click, move, double click and
        /// CopyFeatures all ignore input. The point hooks can change the screen location used for
        /// clicks and moves before it is transformed.
        /// </summary>
        internal virtual bool IsToolAvailable() {
            return true;
        }
        internal virtual System.Drawing.Point GetMapMovePoint(MapMouseEventArgs e) {
            return e.Location;
        }
        internal virtual System.Drawing.Point GetMapClickPoint(MapMouseEventArgs e) {
            return e.Location;
        }
        /// <summary>
        /// Pens given to each new or copied line; when null or empty, Pens is left unassigned on
        /// the feature.
        /// </summary>
        public List<System.Drawing.Pen> LinePen {
            get;
            set;
        }
        #endregion Application specific overridabe methods

        #region Copy Operations
        /// <summary>
        /// Copies line strings and geographic text into the layer once the measurement is complete;
        /// other geometry types are skipped. Copies go to _allFeatures but not to the open line, so
        /// InvalidateCurrentOperation leaves them in place and DeleteFeatures removes them.
        /// </summary>
        public virtual void CopyFeatures(List<Feature> features, SingleValueMeasuredEventArgs e) {
            if (!e.IsMeasurementComplete || !IsToolAvailable()) {
                return;
            }

            foreach (Feature feature in features) {
                if (feature.Geometry is LineString) {
                    CopyLineString(feature.Geometry as LineString);
                }
                else if (feature.Geometry is GeographicText) {
                    var location = (feature.Geometry as GeographicText);
                    // Text copies get no max-plus-one FID; they keep the FID the new geometry is
                    // created with.
                    var geo = new GeographicText(location, location.Text);
                    Feature newFeature = new Feature(geo);
                    _layer.AddFeature(newFeature);
                    _allFeatures.Add(newFeature);
                }
            }
            // Layer bounds are refreshed once, after all copies, rather than per feature.
            VectorLayer.UpdateBounds();
            VectorLayer.Draw();
        }

        /// <summary>
        /// Builds an independent copy: each vertex is a new Point, so editing the copy does not
        /// move the source line.
        /// </summary>
        private void CopyLineString(LineString copyLinestring) {
            LineString currentLineString = new LineString();
            Feature feature = new Feature(currentLineString);
            if (LinePen != null && LinePen.Count > 0) {
               feature.Pens = LinePen;
            }
            foreach (Point point in copyLinestring.Vertices)
            {
                Point currentPoint = new Point(point);
                currentLineString.Vertices.Add(currentPoint);
            }
            // Only the line's own bounds are refreshed here; CopyFeatures updates the layer bounds
            // after the loop.
            currentLineString.UpdateBounds();  // Update feature's and layer bounds
            currentLineString.UpdateBounds();  // Update feature's and layer bounds
            // Add the new LineString feature to the layer
            if (_layer.Collection.Count > 0) {
                int maxFID = _layer.Collection.Max((Feature l) => l.Geometry.FID);
                feature.Geometry.setFID(maxFID + 1);
            }
            _layer.AddFeature(feature);
            _allFeatures.Add(feature);
        }
        #endregion

        /// <summary>
        /// Deletes every feature this tool added, finished lines and copies alike, whether or not
        /// a line is open.
        /// </summary>
        protected void DeleteFeatures() {
            if (_map == null || _layer == null) {
                return;
            }

            if (_allFeatures.Count > 0) {
                foreach (Feature currFeature in _allFeatures) {
                    VectorLayer.DeleteFeature(currFeature);
                }
                _allFeatures.Clear();
            }

            // Clearing the open-line state means the next click starts a new line, even if one was
            // open.
            _currentFeatures.Clear();
            _currentFeature = null;
            _layer.Draw();
        }
    }
}

/*
 * Implements an interactive polyline sketching tool that listens to a Map's click, move and
 * double-click events and builds a LineString feature in the assigned VectorLayer. A click fixes a
 * vertex and then appends a duplicate trailing vertex that mouse moves keep replacing, so the last
 * vertex of the in-progress line is always the rubber-band point. The line ends when a
 * DrawLineStringEvent handler marks a click as final, or on a double-click. It can also be
 * discarded through InvalidateCurrentOperation, which also runs when the tool is released or the
 * layer is replaced. Every feature the tool creates or copies is kept in a list so DeleteFeatures
 * can remove them all later.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Mivolor.Controls.Geometries;
using Cursors = System.Windows.Forms.Cursors;
using Cursor = System.Windows.Forms.Cursor;
using Point = System.Drawing.Point;

namespace Mivolor.Controls
{
    /// <summary>
    /// Control skiceerimiseks kaardil
    /// </summary>
    public class DrawLineStringMapButton : IMapButton
    {
        /// <summary>
        /// Raised on each click that fixes a vertex once the line has at least two vertices;
        /// handlers can end the line by leaving the args' IsFinalPoint true.
        /// </summary>
        public event DrawLineStringEventHandler DrawLineStringEvent;
        public event DrawLineStringEventHandler MoveLineStringEvent;
        /// <summary>
        /// Raised when an in-progress line is discarded, with the current feature, a null point and
        /// the final flag set.
        /// </summary>
        public event DrawLineStringEventHandler DrawLineStringInvalidateCurrentOperationEventHandler;
        /// <summary>
        /// Raised instead of drawing when a click or double-click arrives while the layer is
        /// disabled.
        /// </summary>
        public event InvalidDrawingHandler InvalidDrawingEvent;

        private bool _pressed;
        private Map _map;
        private VectorLayer _layer;
        /// <summary>
        /// Features of the line now being drawn; they are deleted from the layer on cancel, but
        /// only dropped from this list when a line completes.
        /// </summary>
        private List<Feature> _currentFeatures = new List<Feature>();
        /// <summary>
        /// Every feature this tool has added or copied into the layer, used by DeleteFeatures; it
        /// is not cleared when a line completes.
        /// </summary>
        private List<Feature> _allFeatures = new List<Feature>();
        private Feature _currentFeature;

        public DrawLineStringMapButton(Map map)
        {
            _map = map;
            _map.MapClick += OnMapClick;
            _map.MapMove += OnMapMove;
            _map.MapDoubleClick += OnMapDoubleClick;
        }

        /// <summary>
        /// When doubleClickAllowed is false, lines can only be completed by a DrawLineStringEvent
        /// handler marking a point as final.
        /// </summary>
        public DrawLineStringMapButton(Map map, bool doubleClickAllowed)
        {
            _map = map;
            _map.MapClick += OnMapClick;
            _map.MapMove += OnMapMove;

            if (doubleClickAllowed)
            {
                _map.MapDoubleClick += OnMapDoubleClick;
            }
        }

        public Map Map
        {
            get { return _map; }
        }

        public VectorLayer VectorLayer
        {
            get { return _layer; }
            set
            {
                // Cancels before swapping, so an unfinished line is removed from the old layer
                // rather than left behind in it.
                InvalidateCurrentOperation();
                _layer = value;
            }
        }

        internal Feature CurrentFeature
        {
            get { return _currentFeature; }
            set
            {
                _currentFeature = value;
            }
        }

        public List<Feature> CurrentFeatures
        {
            get { return _currentFeatures; }
        }

        protected List<Feature> AllFeatures
        {
            get { return _allFeatures; }
        }

        public override void UnregisterMap()
        {
            _map.MapClick -= OnMapClick;
            _map.MapDoubleClick -= OnMapDoubleClick;
            _map.MapMove -= OnMapMove;
        }

        public override bool Pressed
        {
            get
            {
                return _pressed;
            }
            set
            {
                _pressed = value;
                // Releasing the tool discards any unfinished line before listeners hear of the
                // change.
                if (!_pressed)
                {
                    InvalidateCurrentOperation();
                }
                OnPressedChanged(EventArgs.Empty);

                if (Map != null)
                {
                    OnToolStateChanged(Pressed ? ToolStates.Start : ToolStates.None);
                }
            }
        }

        public override Cursor MapCursor
        {
            get
            {
                // A cross cursor only when there is a layer to draw into and it is enabled;
                // otherwise the no-entry cursor.
                if (_map != null && _layer != null && _layer.Enabled)
                    return Cursors.Cross;
                else
                    return Cursors.No;
            }
        }

        public override void InvalidateCurrentOperation()
        {
            // Nothing to cancel unless a line is actually in progress.
            if (_map == null || _layer == null || _currentFeature == null) return;

            if (DrawLineStringInvalidateCurrentOperationEventHandler != null)
                DrawLineStringInvalidateCurrentOperationEventHandler(this, new DrawLineStringEventArgs(_currentFeature, null, true));

            _currentFeature = null;
            if (_currentFeatures.Count > 0)
            {
                // Only features still in the layer are deleted, so a feature already removed
                // elsewhere is skipped.
                foreach (Feature f in _currentFeatures)
                {
                    //Eemaldamaks viimast ühendjoont kui seda kaardile lisada ei jõutudki
                    if (_layer.Contains(f))
                        _layer.DeleteFeature(f);
                }
                _currentFeatures.Clear();
            }

            _layer.Invalidate();
            _layer.EmitRequestRepaint();
        }

        /// <summary>
        /// Pen list assigned to each new or copied line; the same list object is shared by all
        /// those features.
        /// </summary>
        public List<Pen> LinePen { get; set; }

        private void OnMapClick(object sender, MapMouseEventArgs e)
        {
            if (e.ChangedButton != MouseButton.Left) return;
            // IsToolAvailable is a virtual hook, so subclasses can suppress drawing while the tool
            // is pressed.
            if (!_pressed || _map == null || _layer == null || !IsToolAvailable()) return;
            if (!_layer.Enabled)
            {
                if (InvalidDrawingEvent != null) InvalidDrawingEvent(this, EventArgs.Empty);
                return;
            }

            Geometries.Point mapPoint = _map.MapMode.TransformFromScreenToPixelPointAndWorldPoint(GetMapClickPoint(e));
            if (mapPoint != null)
            {
                LineString lineString = null;
                Boolean newFeature = false;
                // First click of a new line: create the feature; otherwise drop the trailing
                // rubber-band vertex so the clicked point replaces it.
                if (_currentFeature == null)
                {
                    lineString = new LineString();
                    _currentFeature = new Feature(lineString);

                    if (LinePen != null && LinePen.Count > 0)
                    {
                        _currentFeature.Pens = LinePen;
                    }

                    newFeature = true;
                }
                else
                {
                    lineString = _currentFeature.Geometry as LineString;
                    lineString.Vertices.RemoveAt(lineString.Vertices.Count - 1);
                }

                lineString.Vertices.Add(mapPoint);
                lineString.UpdateBounds();
                lineString.UpdateCentroid(true, true);
                _layer.UpdateBounds();

                if (newFeature)
                {
                    // New FID is one above the largest in the layer, e.g. FIDs 3 and 7 give 8; in
                    // an empty layer the geometry keeps its default FID.
                    if (_layer.Collection.Count > 0)
                    {
                        Int32 maxFid = _layer.Collection.Max(l => l.Geometry.FID);
                        _currentFeature.Geometry.FID = maxFid + 1;
                    }

                    _layer.AddFeature(_currentFeature);

                    _currentFeatures.Add(_currentFeature);
                    _allFeatures.Add(_currentFeature);
                }

                // Trace: the first click leaves one vertex, so it skips the events and adds the
                // rubber-band copy, giving 2. The second click removes that copy, adds the point
                // and then raises the events.
                if (lineString.Vertices.Count > 1)
                {
                    DrawLineStringEventArgs args = new DrawLineStringEventArgs(_currentFeature, mapPoint, false);
                    if (MoveLineStringEvent != null) MoveLineStringEvent(this, args);

                    if (DrawLineStringEvent != null) DrawLineStringEvent(this, args);

                    // If no handler set IsFinalPoint, append a new rubber-band copy so moves can
                    // drag the next segment.
                    if (!args.IsFinalPoint)
                    {
                        lineString.Vertices.Add(mapPoint);
                        lineString.UpdateBounds();
                        lineString.UpdateCentroid(true, true);
                        _layer.UpdateBounds();
                    }
                    else
                    {
                        // Completing releases the line; it stays in the layer and in _allFeatures.
                        _currentFeature = null;
                        _currentFeatures.Clear();
                    }
                }
                else
                {
                    lineString.Vertices.Add(mapPoint);
                    lineString.UpdateBounds();
                    lineString.UpdateCentroid(true, true);
                    _layer.UpdateBounds();
                }

                _layer.Invalidate();
                _layer.EmitRequestRepaint();

                // Vertex counts include the rubber-band vertex: 2 after the first click, 3 after
                // the second, and later clicks raise no state change.
                if (lineString.Vertices.Count == 2)
                {
                    OnToolStateChanged(ToolStates.FirstPointPicked);
                }
                else if (lineString.Vertices.Count == 3)
                {
                    OnToolStateChanged(ToolStates.SecondPointPicked);
                }
            }
        }

        private void OnMapMove(object sender, MapMouseEventArgs e)
        {
            // Moves only matter while a line is in progress, which guarantees a trailing vertex
            // exists to replace.
            if (!_pressed || _map == null || _layer == null || !_layer.Enabled || _currentFeature == null || !IsToolAvailable())
                return;

            var lineString = _currentFeature.Geometry as LineString;
            var mapPoint = _map.MapMode.TransformFromScreenToPixelPoint(GetMapMovePoint(e));
            if (mapPoint != null)
            {
                // The rubber-band vertex is removed before MoveLineStringEvent so handlers see
                // only the fixed vertices plus the candidate point in the args.
                lineString.Vertices.RemoveAt(lineString.Vertices.Count - 1);
                if (MoveLineStringEvent != null)
                    MoveLineStringEvent(this, new DrawLineStringEventArgs(_currentFeature, mapPoint, false));
                lineString.Vertices.Add(mapPoint);
                lineString.UpdateBounds();
                lineString.UpdateCentroid(true, true);
                _layer.UpdateBounds();
                // Only a repaint is requested here, without Invalidate, unlike the click and
                // cancel paths.
                _layer.EmitRequestRepaint();
            }
        }

        private void OnMapDoubleClick(object sender, MapMouseEventArgs e)
        {
            if (e.ChangedButton != MouseButton.Left) return;
            if (!_pressed || _map == null || _layer == null || !IsToolAvailable()) return;
            if (!_layer.Enabled)
            {
                if (InvalidDrawingEvent != null)
                    InvalidDrawingEvent(this, EventArgs.Empty);
                return;
            }
            if (_currentFeature == null) return;

            // Reads e.Location directly rather than through the GetMapClickPoint hook.
            Geometries.Point mapPoint = _map.MapMode.TransformFromScreenToPixelPointAndWorldPoint(e.Location);
            if (mapPoint != null)
            {
                var lineString = _currentFeature.Geometry as LineString;
                // Removes the rubber-band vertex; the double-clicked point itself is passed to
                // handlers but not added as a vertex.
                lineString.Vertices.RemoveAt(lineString.Vertices.Count - 1);

                // With one or fewer real vertices left, the line is not completed, the current
                // feature stays active and the rubber-band vertex is put back.
                if (lineString.Vertices.Count > 1)
                {
                    if (DrawLineStringEvent != null)
                        DrawLineStringEvent(this, new DrawLineStringEventArgs(_currentFeature, mapPoint, true));
                    // The completed line remains in the layer and in _allFeatures.
                    _currentFeature = null;
                    _currentFeatures.Clear();
                }
                else
                {
                    lineString.Vertices.Add(mapPoint);
                }

                _layer.Invalidate();
                _layer.EmitRequestRepaint();
            }
        }

        internal virtual bool IsToolAvailable()
        {
            return true;
        }

        /// <summary>
        /// Virtual hooks letting subclasses adjust the screen point, for example to snap, before it
        /// is transformed to map coordinates.
        /// </summary>
        internal virtual Point GetMapMovePoint(MapMouseEventArgs e)
        {
            return e.Location;
        }

        internal virtual Point GetMapClickPoint(MapMouseEventArgs e)
        {
            return e.Location;
        }

        #region Copy/Delete

        /// <summary>
        /// Copies nothing until the measurement is reported complete. Line strings and geographic
        /// texts are duplicated into this tool's layer, and any other geometry type is skipped.
        /// </summary>
        public virtual void CopyFeatures(List<Feature> features, SingleValueMeasuredEventArgs e)
        {
            if (!e.IsMeasurementComplete || !IsToolAvailable())
                return;

            foreach (Feature feature in features)
            {
                if (feature.Geometry is LineString)
                {
                    CopyLineString(feature.Geometry as LineString);
                }
                else if (feature.Geometry is GeographicText)
                {
                    var copyText = feature.Geometry as GeographicText;
                    // Copied texts get no new FID, unlike copied line strings.
                    GeographicText newGt = new GeographicText(copyText, copyText.Text);
                    Feature newFeature = new Feature(newGt);
                    _layer.AddFeature(newFeature);
                    _allFeatures.Add(newFeature);
                }
            }
            VectorLayer.UpdateBounds();
            VectorLayer.Invalidate();
            VectorLayer.EmitRequestRepaint();
        }

        private void CopyLineString(LineString copyLinestring)
        {
            LineString lineString = new LineString();
            Feature newFeature = new Feature(lineString);

            if (LinePen != null && LinePen.Count > 0)
            {
                newFeature.Pens = LinePen;
            }

            foreach (var point in copyLinestring.Vertices)
            {
                // Each vertex is a new Point built from the source, so editing the copy does not
                // move the original's vertices.
                var newPoint = new Mivolor.Controls.Geometries.Point(point);
                lineString.Vertices.Add(newPoint);
            }
            lineString.UpdateBounds();
            lineString.UpdateBounds();
            lineString.UpdateCentroid(true, true);

            if (_layer.Collection.Count > 0)
            {
                Int32 maxFid = _layer.Collection.Max(l => l.Geometry.FID);
                newFeature.Geometry.FID = maxFid + 1;
            }

            _layer.AddFeature(newFeature);
            _allFeatures.Add(newFeature);
        }

        /// <summary>
        /// Removes from the layer every feature this tool created or copied, including a line still
        /// being drawn, and resets the drawing state.
        /// </summary>
        protected void DeleteFeatures()
        {
            // Runs whether or not a line is currently being drawn.
            if (_map == null || _layer == null)
                return;

            if (_allFeatures.Count > 0)
            {
                foreach (Feature f in _allFeatures)
                {
                    VectorLayer.DeleteFeature(f);
                }
                _allFeatures.Clear();
            }

            // Cleared even when _allFeatures was empty, so the tool always returns to the
            // no-line-in-progress state.
            _currentFeatures.Clear();
            _currentFeature = null;

            _layer.Invalidate();
            _layer.EmitRequestRepaint();
        }

        #endregion
    }
}

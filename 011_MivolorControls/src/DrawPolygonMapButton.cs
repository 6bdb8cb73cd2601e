/*
 * Lets the user draw polygons on a map with the mouse and tracks the features it puts into a
 * vector layer. The constructor subscribes to the map's mouse, view and orientation events. Each
 * left click adds a vertex, and pointer moves drag a trailing temporary vertex. A double click
 * finishes the polygon, and so does a click after which the event args report IsFinalPoint. The
 * unfinished polygon lives in _currentFeature and _currentFeatures, which
 * InvalidateCurrentOperation removes from the layer. _allFeatures keeps every drawn or copied
 * feature until DeleteFeatures removes them.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace Mivolor.Controls
{
    public class DrawPolygonMapButton : IMapButton
    {
        /// <summary>
        /// Whether the tool is active; clicks, moves and double clicks are ignored while it is
        /// false.
        /// </summary>
        private bool _pressed;
        private Map _map;
        private VectorLayer _layer;
        /// <summary>
        /// Polygon being drawn, or null when none is in progress; its exterior ring ends with a
        /// temporary vertex that follows the pointer.
        /// </summary>
        private Feature _currentFeature;

        /// <summary>
        /// Features created for the polygon in progress; emptied when it is finished or abandoned,
        /// and only these are deleted by InvalidateCurrentOperation.
        /// </summary>
        private List<Feature> _currentFeatures = new List<Feature>();
        /// <summary>
        /// Every feature this tool added to the layer, drawn or copied; finished polygons stay here
        /// until DeleteFeatures removes them.
        /// </summary>
        private List<Feature> _allFeatures = new List<Feature>();

        public event DrawPolygonEventHandler DrawPolygonEvent;
        /// <summary>
        /// Raised by InvalidateCurrentOperation before the unfinished feature is removed from the
        /// layer, so handlers still see it.
        /// </summary>
        public event DrawPolygonEventHandler DrawPolygonInvalidateCurrentOperationEventHandler;
        /// <summary>
        /// Raised when a click or double click arrives while the layer is disabled; no vertex is
        /// added then.
        /// </summary>
        public event InvalidDrawingHandler InvalidDrawingEvent;

        public DrawPolygonMapButton(Map map)
        {
            _map = map;

            RegisterMap();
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
                // Abandons a polygon in progress before the switch, so its unfinished feature is
                // deleted from the layer that actually holds it.
                InvalidateCurrentOperation();

                _layer = value;
            }
        }

        internal Feature CurrentFeature
        {
            get { return _currentFeature; }
            set { _currentFeature = value; }
        }

        public List<Feature> CurrentFeatures
        {
            get { return _currentFeatures; }
        }

        protected List<Feature> AllFeatures
        {
            get { return _allFeatures; }
        }

        /// <summary>
        /// Detaches only the three mouse handlers; the view and orientation handlers added by
        /// RegisterMap stay attached.
        /// </summary>
        public override void UnregisterMap()
        {
            _map.MapClick -= OnMapClick;
            _map.MapDoubleClick -= OnMapDoubleClick;
            _map.MapMove -= OnMapMove;
        }

        public override bool Pressed
        {
            get { return _pressed; }
            set
            {
                _pressed = value;

                // Releasing the tool discards an unfinished polygon; finished ones remain in the
                // layer.
                if (!_pressed)
                {
                    InvalidateCurrentOperation();
                }

                OnPressedChanged(new System.EventArgs());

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
                // Cross only when drawing is possible: a map, an enabled layer and
                // IsToolAvailable; otherwise the No cursor.
                if (_map != null && _layer != null && _layer.Enabled && IsToolAvailable())
                {
                    return System.Windows.Forms.Cursors.Cross;
                }
                else
                {
                    return System.Windows.Forms.Cursors.No;
                }
            }
        }

        public override void InvalidateCurrentOperation()
        {
            // Nothing to discard when no polygon is in progress; the layer is then not repainted
            // either.
            if (_map == null || _layer == null || _currentFeature == null)
            {
                return;
            }

            if (DrawPolygonInvalidateCurrentOperationEventHandler != null)
            {
                DrawPolygonInvalidateCurrentOperationEventHandler(this, new DrawPolygonEventArgs(_currentFeature, null, true));
            }

            _currentFeature = null;

            // Nur die aktuell "gezeichneten" Features werden gelöscht.
            if (_currentFeatures.Count > 0)
            {
                foreach (Feature feature in _currentFeatures)
                {
                    // Skips features the layer no longer holds.
                    if (_layer.Contains(feature))
                    {
                        _layer.DeleteFeature(feature);
                    }
                }

                _currentFeatures.Clear();
            }

            _layer.Invalidate();
            _layer.EmitRequestRepaint();
        }

        public List<Pen> LinePen { get; set; }

        public List<Brush> AreaBrushes { get; set; }

        protected virtual void OnMapClick(object sender, MapMouseEventArgs e)
        {
            // Only left clicks add vertices.
            if (e.ChangedButton != MouseButton.Left)
            {
                return;
            }
            if (!_pressed || _map == null || _layer == null || !IsToolAvailable())
            {
                return;
            }

            if (!_layer.Enabled)
            {
                if (InvalidDrawingEvent != null)
                {
                    InvalidDrawingEvent(this, new System.EventArgs());
                }
                return;
            }

            // A null result means the location could not be transformed, and the click is ignored.
            Mivolor.Controls.Geometries.Point p = _map.MapMode.TransformFromScreenToPixelPointAndWorldPoint(e.Location);
            if (p != null)
            {
                Mivolor.Controls.Geometries.Polygon polygon = null;
                bool newPolygon = false;

                if (_currentFeature == null)
                {
                    polygon = new Mivolor.Controls.Geometries.Polygon();
                    _currentFeature = new Feature(polygon);
                    // Brushes are assigned only together with non-empty pens; otherwise Pens and
                    // Brushes stay as the Feature constructor left them.
                    if (LinePen != null && LinePen.Count > 0)
                    {
                        _currentFeature.Pens = LinePen;
                        _currentFeature.Brushes = AreaBrushes;
                    }

                    newPolygon = true;
                }
                else
                {
                    polygon = _currentFeature.Geometry as Mivolor.Controls.Geometries.Polygon;

                    // Wenn bereits ein Polygon existiert, dann den temporären Punkt aus der Shell löschen.
                    polygon.ExteriorRing.Vertices.RemoveAt(polygon.ExteriorRing.Vertices.Count - 1);
                }

                // The clicked point becomes a real vertex, and the bounds and centroids of ring,
                // polygon and layer are refreshed to match the new shape.
                polygon.ExteriorRing.Vertices.Add(p);
                polygon.ExteriorRing.UpdateBounds();
                polygon.ExteriorRing.UpdateCentroid(true, true);
                polygon.UpdateBounds();
                polygon.UpdateCentroid(true, true);
                _layer.UpdateBounds();

                if (newPolygon)
                {
                    // Max throws on an empty sequence, hence the count check; on an empty layer
                    // the FID is left unchanged. The new FID is one above the highest, e.g. FIDs 3
                    // and 7 give 8, and it is read before AddFeature, so the new feature does not
                    // count itself.
                    if (_layer.Collection.Count > 0)
                    {
                        int id = _layer.Collection.Max((l) => { return l.Geometry.FID; });
                        _currentFeature.Geometry.FID = id + 1;
                    }

                    _layer.AddFeature(_currentFeature);
                    _currentFeatures.Add(_currentFeature);
                    _allFeatures.Add(_currentFeature);
                }

                // A count of 1 means this was the first click; from the second click on, handlers
                // are told of each new vertex.
                if (polygon.ExteriorRing.Vertices.Count > 1)
                {
                    DrawPolygonEventArgs args = new DrawPolygonEventArgs(_currentFeature, p, false);

                    if (DrawPolygonEvent != null)
                    {
                        DrawPolygonEvent(this, args);
                    }

                    // IsFinalPoint is read from the args after the handlers ran. When false, the
                    // point is appended a second time as the temporary vertex that OnMapMove
                    // drags. When true, the polygon stays as it is and the next click starts a new
                    // one.
                    if (!args.IsFinalPoint)
                    {
                        polygon.ExteriorRing.Vertices.Add(p);
                        polygon.ExteriorRing.UpdateBounds();
                        polygon.ExteriorRing.UpdateCentroid(true, true);
                        polygon.UpdateBounds();
                        polygon.UpdateCentroid(true, true);
                        _layer.UpdateBounds();
                    }
                    else
                    {
                        _currentFeature = null;
                        _currentFeatures.Clear();
                    }
                }
                else
                {
                    // First vertex: a copy of it becomes the temporary vertex, giving two vertices
                    // at the same place.
                    polygon.ExteriorRing.Vertices.Add(p);
                    polygon.ExteriorRing.UpdateBounds();
                    polygon.ExteriorRing.UpdateCentroid(true, true);
                    polygon.UpdateBounds();
                    polygon.UpdateCentroid(true, true);
                    _layer.UpdateBounds();
                }


                _layer.Invalidate();
                _layer.EmitRequestRepaint();

                // Counts include the temporary vertex: the first click gives [p1, p1] = 2, the
                // second [p1, p2, p2] = 3, the third 4, and later clicks change no state.
                if (polygon.ExteriorRing.Vertices.Count == 2)
                {
                    OnToolStateChanged(ToolStates.FirstPointPicked);
                }
                else if (polygon.ExteriorRing.Vertices.Count == 3)
                {
                    OnToolStateChanged(ToolStates.SecondPointPicked);
                }
                else if (polygon.ExteriorRing.Vertices.Count == 4)
                {
                    OnToolStateChanged(ToolStates.ThirdPointPicked);
                }
            }
        }

        protected virtual void OnMapMove(object sender, MapMouseEventArgs e)
        {
            // Only a polygon in progress is updated; unlike clicks, the layer's Enabled flag is
            // not checked here.
            if (!_pressed || _map == null || _layer == null || _currentFeature == null || !IsToolAvailable())
            {
                return;
            }

            Mivolor.Controls.Geometries.Polygon polygon = _currentFeature.Geometry as Mivolor.Controls.Geometries.Polygon;

            // Die Koordinaten des temporären Punktes im Polygon updaten.
            Mivolor.Controls.Geometries.Point p = _map.MapMode.TransformFromScreenToPixelPoint(e.Location);
            if (p != null)
            {
                // Replaces the trailing temporary vertex with the pointer position, transformed
                // with TransformFromScreenToPixelPoint rather than the variant used for clicks.
                polygon.ExteriorRing.Vertices.RemoveAt(polygon.ExteriorRing.Vertices.Count - 1);
                polygon.ExteriorRing.Vertices.Add(p);
                polygon.ExteriorRing.UpdateBounds();
                polygon.ExteriorRing.UpdateCentroid(true, true);
                polygon.UpdateBounds();
                polygon.UpdateCentroid(true, true);
                _layer.UpdateBounds();

                _layer.EmitRequestRepaint();
            }
        }

        protected virtual void OnMapDoubleClick(object sender, MapMouseEventArgs e)
        {
            if (!_pressed || _map == null || _layer == null || !IsToolAvailable())
            {
                return;
            }

            if (!_layer.Enabled)
            {
                if (InvalidDrawingEvent != null)
                {
                    InvalidDrawingEvent(this, new System.EventArgs());
                }
                return;
            }

            // A double click with no polygon in progress does nothing.
            if (_currentFeature == null)
            {
                return;
            }

            Mivolor.Controls.Geometries.Point p = _map.MapMode.TransformFromScreenToPixelPointAndWorldPoint(e.Location);
            if (p != null)
            {
                Mivolor.Controls.Geometries.Polygon polygon = _currentFeature.Geometry as Mivolor.Controls.Geometries.Polygon;
                // Drops the temporary vertex; the double-click position is not added as a vertex
                // and is only passed to handlers.
                polygon.ExteriorRing.Vertices.RemoveAt(polygon.ExteriorRing.Vertices.Count - 1);

                // With two or fewer vertices the feature stays current and the temporary vertex is
                // put back, so the next click or move replaces it and not a real vertex.
                if (polygon.ExteriorRing.Vertices.Count > 2)
                {
                    // Example: after clicks on p1, p2 and p3 the ring is [p1, p2, p3, p3];
                    // dropping the temporary vertex leaves three, so the polygon is finished and
                    // handlers get the final flag.
                    if (DrawPolygonEvent != null)
                    {
                        DrawPolygonEvent(this, new DrawPolygonEventArgs(_currentFeature, p, true));
                    }

                    // Forgetting the feature leaves it in the layer and in _allFeatures as a
                    // finished polygon.
                    _currentFeature = null;
                    _currentFeatures.Clear();
                }
                else
                {
                    polygon.ExteriorRing.Vertices.Add(p);
                }

                _layer.Invalidate();
                _layer.EmitRequestRepaint();
            }
        }

        /// <summary>
        /// Empty hooks, bound by RegisterMap to both the public and internal view and orientation
        /// events; being virtual, subclasses can override them.
        /// </summary>
        protected virtual void OnOrientationChanged(object sender, OrientationEventArgs e)
        {
        }

        protected virtual void OnViewChanged(object sender, ViewEventArgs e)
        {
        }

        /// <summary>
        /// Gate for clicks, moves, double clicks, copying and the cursor; always true here, virtual
        /// so a subclass can restrict the tool.
        /// </summary>
        protected virtual bool IsToolAvailable()
        {
            return true;
        }

        public virtual void CopyFeatures(List<Feature> features, SingleValueMeasuredEventArgs e)
        {
            // Copies only once the measurement reports completion.
            if (!e.IsMeasurementComplete || !IsToolAvailable())
            {
                return;
            }

            foreach (var f in features)
            {
                // Polygons and geographic texts are copied; features with other geometry types are
                // skipped.
                if (f.Geometry is Mivolor.Controls.Geometries.Polygon)
                {
                    CopyPolygon(f.Geometry as Mivolor.Controls.Geometries.Polygon);
                }
                else if (f.Geometry is Mivolor.Controls.Geometries.GeographicText)
                {
                    Mivolor.Controls.Geometries.GeographicText geographicText = f.Geometry as Mivolor.Controls.Geometries.GeographicText;
                    Mivolor.Controls.Geometries.GeographicText copyGt = new Mivolor.Controls.Geometries.GeographicText(geographicText, geographicText.Text);

                    // Text copies get no FID and no pens or brushes, unlike copies made by
                    // CopyPolygon.
                    Feature newFeature = new Feature(copyGt);

                    _layer.AddFeature(newFeature);
                    // Copies go into _allFeatures but not _currentFeatures, so
                    // InvalidateCurrentOperation leaves them, while DeleteFeatures removes them.
                    _allFeatures.Add(newFeature);
                }
            }

            // Layer bounds are refreshed once, after all copies are added.
            this.VectorLayer.UpdateBounds();
            this.VectorLayer.EmitRequestRepaint();
        }

        /// <summary>
        /// Builds a new polygon from copies of the source's exterior-ring vertices only, so no
        /// point is shared with the source; pens, brushes and FID follow the same rules as for a
        /// newly drawn polygon.
        /// </summary>
        private void CopyPolygon(Mivolor.Controls.Geometries.Polygon copyPolygon)
        {
            // Polygon
            Mivolor.Controls.Geometries.Polygon polygon = new Mivolor.Controls.Geometries.Polygon();
            Feature feature = new Feature(polygon);
            if (LinePen != null && LinePen.Count > 0)
            {
                feature.Pens = LinePen;
                feature.Brushes = AreaBrushes;
            }

            // Linear Ring
            foreach (Mivolor.Controls.Geometries.Point p in copyPolygon.ExteriorRing.Vertices)
            {
                Mivolor.Controls.Geometries.Point copyPoint = new Mivolor.Controls.Geometries.Point(p);
                polygon.ExteriorRing.Vertices.Add(copyPoint);
            }

            polygon.ExteriorRing.UpdateBounds();
            polygon.ExteriorRing.UpdateCentroid(true, true);
            polygon.UpdateBounds();
            polygon.UpdateCentroid(true, true);

            // In Layer einfügen
            if (_layer.Collection.Count > 0)
            {
                int id = _layer.Collection.Max((l) => { return l.Geometry.FID; });
                feature.Geometry.FID = id + 1;
            }

            _layer.AddFeature(feature);
            _allFeatures.Add(feature);
        }

        /// <summary>
        /// Called once, from the constructor.
        /// </summary>
        private void RegisterMap()
        {
            _map.MapClick += OnMapClick;
            _map.MapDoubleClick += OnMapDoubleClick;
            _map.MapMove += OnMapMove;

            _map.ViewChanged += OnViewChanged;
            _map.InternalViewChanged += OnViewChanged;

            _map.OrientationChanged += OnOrientationChanged;
            _map.InternalOrientationChanged += OnOrientationChanged;
        }

        /// <summary>
        /// Removes every feature in _allFeatures, whether or not a polygon is in progress.
        /// </summary>
        protected void DeleteFeatures()
        {
            if (_map == null || _layer == null)
            {
                return;
            }

            if (_allFeatures.Count > 0)
            {
                foreach (Feature feature in _allFeatures)
                {
                    // Deletes through the VectorLayer property, without the Contains check used by
                    // InvalidateCurrentOperation.
                    VectorLayer.DeleteFeature(feature);
                }

                _allFeatures.Clear();
            }

            // Also drops the polygon in progress; its feature was in _allFeatures and has just
            // been deleted above.
            _currentFeatures.Clear();
            _currentFeature = null;

            _layer.Invalidate();
            _layer.EmitRequestRepaint();
        }

    }
}

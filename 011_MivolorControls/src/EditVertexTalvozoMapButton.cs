/*
 * Lets the user edit vector features on a map by dragging them. A mouse-down on an editable
 * feature picks it, each mouse move rewrites the grabbed vertex (or the whole point) in map
 * coordinates, and mouse-up ends the edit, raises EditVertexCompleted and places small circle
 * markers on the edited shape. The three handlers share their state in private fields: the feature
 * being dragged, the vertex index, the mouse-down flag and the saved pen color used to highlight
 * the feature's border and later restore it. InsertVertex, RemoveVertex and GetRegion act directly
 * at a screen position, and InsertVertex also sets up the same drag state so the new vertex
 * follows the mouse until the next mouse-up. Every mouse handler returns early unless IsValid
 * accepts the event.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using Mivolor.Controls.Geometries;
using Mivolor.Controls.Utils;
using Point = System.Drawing.Point;

namespace Mivolor.Controls
{
    public class EditVertexTalvozoMapButton : IMapButton
    {
        /// <summary>
        /// Index into the vertex list of the grabbed line, or of the grabbed polygon's exterior
        /// ring. -1 means no vertex is grabbed, and OnMapMove then leaves lines and polygons
        /// unchanged.
        /// </summary>
        private int _indexOfSelectedVertex = -1;
        /// <summary>
        /// Backing field for Pressed; while it is false, IsValid rejects every mouse event.
        /// </summary>
        private bool _pressed;
        private Map _map;
        private VectorLayer _layer;
        /// <summary>
        /// Set on mouse-down and by InsertVertex, and cleared on mouse-up. OnMapMouseUp does
        /// nothing unless it is set, so a release that did not follow a press handled here is
        /// ignored.
        /// </summary>
        private bool _isMouseDown;
        /// <summary>
        /// Feature under edit. It is non-null from the selecting mouse-down until the mouse-up, and
        /// while it is set further mouse-downs are ignored.
        /// </summary>
        private Feature _selectedFeatureToDrag;
        /// <summary>
        /// True only when the feature already had its own pen or symbol and that pen was turned
        /// red. RestoreBorderColor then writes _originalColor back; otherwise it nulls the
        /// feature's local style.
        /// </summary>
        private bool _isStyleChanged;
        private Color _originalColor;
        /// <summary>
        /// Set by InsertVertex and cleared on mouse-up; while it is true, IsValid accepts any mouse
        /// button, not only the left one.
        /// </summary>
        private bool _newVertexState;

        public event InvalidDrawingHandler InvalidDrawingEvent;

        public event EditVertexEventHandler EditVertexCompleted;

        public EditVertexTalvozoMapButton(Map map)
        {
            _map = map;
            // These subscriptions stay active until UnregisterMap removes them, and until then the
            // map's events keep a reference to this button.
            _map.MapMouseDown += new MapMouseEventHandler(OnMapMouseDown);
            _map.MapMouseUp += new MapMouseEventHandler(OnMapMouseUp);
            _map.MapMove += new MapMouseEventHandler(OnMapMove);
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
                // Invalidate previous operation.
                InvalidateCurrentOperation();
                _layer = value;
            }
        }

        public override void UnregisterMap()
        {
            // Removing with new delegate instances works because delegates compare equal when
            // their target and method match.
            _map.MapMouseDown -= new MapMouseEventHandler(OnMapMouseDown);
            _map.MapMouseUp -= new MapMouseEventHandler(OnMapMouseUp);
            _map.MapMove -= new MapMouseEventHandler(OnMapMove);
        }

        public override bool Pressed
        {
            get { return _pressed; }
            set
            {
                _pressed = value;
                // If button is released, cancel any currently running operation.
                if (!_pressed)
                {
                    InvalidateCurrentOperation();
                }
                // Called on every assignment, even when the value does not change.
                OnPressedChanged(new System.EventArgs());
            }
        }

        public override Cursor MapCursor
        {
            get
            {
                // Editability is not checked here, so an enabled but read-only layer still shows
                // the Cross cursor even though IsValid rejects clicks on it.
                if (_map == null || _layer == null || !_layer.Enabled)
                {
                    return Cursors.No;
                }

                return Cursors.Cross;
            }
        }

        public override void InvalidateCurrentOperation()
        {
            if (_map == null || _layer == null)
            {
                return;
            }
        }

        /// <summary>
        /// If we are dragging a feature, let's update its position to reflect the operation.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnMapMove(object sender, MapMouseEventArgs e)
        {
            if (_selectedFeatureToDrag == null)
            {
                return;
            }

            // Move events go through the same button check as clicks, so a move is accepted only
            // when its ChangedButton passes IsValid.
            if (!IsValid(e.ChangedButton))
            {
                return;
            }

            if (_selectedFeatureToDrag != null)
            {
                // A point or point collection is moved by replacing its geometry. A line or
                // polygon only has its grabbed vertex rewritten, and only when a vertex index was
                // found on mouse-down.
                if (_selectedFeatureToDrag.Geometry is Geometries.Point || _selectedFeatureToDrag.Geometry is AbstractGeometryCollection<Geometries.Point>)
                {
                    UpdatePointGeometry(e.Location);
                }
                else
                {
                    if (_indexOfSelectedVertex >= 0)
                    {
                        UpdateLineAndPolygonGeometry(e.Location);
                    }
                }
                // Repaint after each accepted move so the shape follows the cursor while dragging.
                _layer.EmitRequestRepaint();
            }
        }

        /// <summary>
        /// If we were updating a feature, stop it and fire the EditVertexCompleted event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnMapMouseUp(object sender, MapMouseEventArgs e)
        {
            if (_selectedFeatureToDrag == null || !_isMouseDown)
            {
                return;
            }

            if (!IsValid(e.ChangedButton))
            {
                return;
            }

            _isMouseDown = false;

            EditVertexEventArgs args = new EditVertexEventArgs(_selectedFeatureToDrag);

            // Markers are rebuilt only when EditVertexCompleted has a handler. With no handler,
            // the markers removed on mouse-down are not recreated, but the style reset below still
            // runs.
            if (EditVertexCompleted != null)
            {
                EditVertexCompleted(this, args);
                // The old markers are removed before new ones are added, so markers from earlier
                // edits do not pile up.
                _layer.DeleteNonEditableFeatures();

                if (_selectedFeatureToDrag.Geometry is Mivolor.Controls.Geometries.LineString)
                {
                    // A line gets markers on its first two vertices only, which requires at least
                    // two vertices. Only a plain LineString matches this test, not a line
                    // collection.
                    List<Mivolor.Controls.Geometries.Point> vertices = ((Mivolor.Controls.Geometries.LineString)_selectedFeatureToDrag.Geometry).Vertices;

                    List<Pen> pens = new List<Pen>();
                    List<Brush> brushes = new List<Brush>();
                    List<Symbol> symbols = new List<Symbol>();

                    // One pen, symbol list and brush list are shared by every marker created in
                    // this branch.
                    Pen pen = new Pen(new SolidBrush(Color.FromArgb(0, 170, 170)), 2F);
                    pen.MiterLimit = 1;
                    pens.Add(pen);

                    SimpleSymbol symbol1 = new SimpleSymbol(SymbolIconType.Circle, new Size(8, 8), pens, brushes);
                    symbols.Add(symbol1);
                    Feature feature1 = new Feature(vertices[0], pens, brushes, symbols, new TextStyle());

                    // Cannot edit the added features
                    feature1.Attributes.SetAttributte("NonEditable", 1, "1");

                    _layer.AddFeature(feature1);

                    Feature feature2 = new Feature(vertices[1], pens, brushes, symbols, new TextStyle());

                    // Cannot edit the added features
                    feature2.Attributes.SetAttributte("NonEditable", 1, "1");

                    _layer.AddFeature(feature2);
                }

                // Only a plain Polygon matches this test; polygon collections get no markers.
                if (_selectedFeatureToDrag.Geometry is Mivolor.Controls.Geometries.Polygon)
                {
                    // Markers are placed on the first four exterior ring vertices; a ring with
                    // fewer than three vertices makes these indexes throw.
                    List<Mivolor.Controls.Geometries.Point> vertices = ((Mivolor.Controls.Geometries.Polygon)_selectedFeatureToDrag.Geometry).ExteriorRing.Vertices;

                    List<Pen> pens = new List<Pen>();
                    List<Brush> brushes = new List<Brush>();
                    List<Symbol> symbols = new List<Symbol>();

                    Pen pen = new Pen(new SolidBrush(Color.FromArgb(0, 170, 170)), 2F);
                    pen.MiterLimit = 1;
                    pens.Add(pen);

                    SimpleSymbol symbol1 = new SimpleSymbol(SymbolIconType.Circle, new Size(8, 8), pens, brushes);
                    symbols.Add(symbol1);
                    Feature feature1 = new Feature(vertices[0],
                            pens, brushes, symbols, new TextStyle());
                    // Cannot edit the added features
                    feature1.Attributes.SetAttributte("NonEditable", 1, "1");
                    _layer.AddFeature(feature1);

                    Feature feature2 = new Feature(vertices[1],
                            pens, brushes, symbols, new TextStyle());
                    // Cannot edit the added features
                    feature2.Attributes.SetAttributte("NonEditable", 1, "1");
                    _layer.AddFeature(feature2);

                    Feature feature3 = new Feature(vertices[2],
                            pens, brushes, symbols, new TextStyle());
                    // Cannot edit the added features
                    feature3.Attributes.SetAttributte("NonEditable", 1, "1");
                    _layer.AddFeature(feature3);

                    if (vertices.Count > 3)
                    {
                        Feature feature4 = new Feature(vertices[3],
                                pens, brushes, symbols, new TextStyle());
                        // Cannot edit the added features
                        feature4.Attributes.SetAttributte("NonEditable", 1, "1");
                        _layer.AddFeature(feature4);
                    }
                }
            }

            // RestoreBorderColor reads _selectedFeatureToDrag, so it must run before the field is
            // cleared below, which ends the drag.
            RestoreBorderColor();
            _selectedFeatureToDrag = null;
            _indexOfSelectedVertex = -1;
            _newVertexState = false;
        }

        /// <summary>
        /// Get the feature we want to move: a point always, a line or a polygon only
        /// when one of its vertices is hit
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnMapMouseDown(object sender, MapMouseEventArgs e)
        {
            // Only one drag at a time: a press during an edit is ignored.
            if (_selectedFeatureToDrag != null)
            {
                return;
            }

            if (!IsValid(e.ChangedButton))
            {
                return;
            }

            _isMouseDown = true;
            // Hit test at the screen position through the map's current mode.
            List<Feature> drawList = _layer.SelectGeometries(_map.MapMode, e.X, e.Y);

            List<Feature> list = new List<Feature>();
            foreach (Feature f in drawList)
            {
                // Markers added by this button carry a non-empty NonEditable attribute. They are
                // dropped here, so a click on a marker selects the feature beneath it or nothing
                // at all.
                if (f.Attributes.GetAttribute("NonEditable") == null ||
                    f.Attributes.GetAttribute("NonEditable") == string.Empty)
                {
                    list.Add(f);
                }
            }
            drawList = list;

            if (drawList.Count > 0)
            {
                bool selectedVertex = false;
                // When several features are hit, the last one in the returned list is the one
                // edited.
                Feature feature = drawList[drawList.Count - 1];

                if (feature.Geometry is Mivolor.Controls.Geometries.Point || feature.Geometry is AbstractGeometryCollection<Mivolor.Controls.Geometries.Point>)
                {
                    selectedVertex = false;
                }
                else
                {
                    if (feature.Geometry is Mivolor.Controls.Geometries.Polygon || feature.Geometry is AbstractGeometryCollection<Mivolor.Controls.Geometries.Polygon>)
                    {
                        // A ring closed by repeating its first vertex loses that copy here, and
                        // the change persists in the feature. Vertex search and dragging then see
                        // each corner once; for example, the ring A,B,C,A becomes A,B,C.
                        List<Mivolor.Controls.Geometries.Point> points = (GetPolygon(feature)).ExteriorRing.Vertices;
                        if (points[0].Equals(points[points.Count - 1]))
                            points.RemoveAt(points.Count - 1);
                    }
                    // Lines and polygons are selected only when the click lands on one of their
                    // vertices.
                    _indexOfSelectedVertex = SearchIndexOfVertex(feature, e.Location);
                    selectedVertex = (_indexOfSelectedVertex >= 0);
                }

                if (selectedVertex)
                {
                    _selectedFeatureToDrag = feature;
                    // _selectedFeatureToDrag must be assigned before HighlightFeatureBorder is
                    // called, because that method styles the field rather than its argument.
                    HighlightFeatureBorder(feature);
                    // Markers are removed while the drag runs and are rebuilt on mouse-up.
                    _layer.DeleteNonEditableFeatures();
                }
                else
                {
                    // A lone Point is grabbed wherever it was hit. Point collections, and lines or
                    // polygons clicked away from a vertex, are not selected, although _isMouseDown
                    // stays set.
                    if (feature.Geometry is Mivolor.Controls.Geometries.Point)
                    {
                        _indexOfSelectedVertex = SearchIndexOfVertex(feature, e.Location);
                        _selectedFeatureToDrag = feature;
                        HighlightFeatureBorder(feature);
                        _layer.DeleteNonEditableFeatures();
                    }
                }
                _layer.Invalidate();
                _layer.EmitRequestRepaint();
            }
        }

        private void UpdatePointGeometry(Point location)
        {
            // The whole geometry object is replaced by the position converted from screen
            // coordinates through the map mode.
            _selectedFeatureToDrag.Geometry = _map.MapMode.TransformFromScreenToPixelPointAndWorldPoint(location);
        }

        /// <summary>
        /// Swaps the vertex at _indexOfSelectedVertex for the converted cursor position. Removing
        /// and then inserting at the same index keeps the list length and order unchanged. A line
        /// needs more than one vertex and a ring more than two; otherwise nothing changes. For a
        /// multi-geometry, only the last member is edited, because the GetLineString and GetPolygon
        /// helpers return that member.
        /// </summary>
        private void UpdateLineAndPolygonGeometry(Point location)
        {
            if (_selectedFeatureToDrag.Geometry is Mivolor.Controls.Geometries.LineString || _selectedFeatureToDrag.Geometry is AbstractGeometryCollection<Mivolor.Controls.Geometries.LineString>)
            {
                Mivolor.Controls.Geometries.LineString lineString = GetLineString(_selectedFeatureToDrag);
                if (lineString.Vertices.Count > 1)
                {
                    lineString.Vertices.RemoveAt(_indexOfSelectedVertex);
                    lineString.Vertices.Insert(_indexOfSelectedVertex, _map.MapMode.TransformFromScreenToPixelPointAndWorldPoint(location));
                }
            }
            else 
            {
                if (_selectedFeatureToDrag.Geometry is Mivolor.Controls.Geometries.Polygon || _selectedFeatureToDrag.Geometry is AbstractGeometryCollection<Mivolor.Controls.Geometries.Polygon>)
                {
                    Mivolor.Controls.Geometries.Polygon polygon = GetPolygon(_selectedFeatureToDrag);
                    if (polygon.ExteriorRing.Vertices.Count > 2)
                    {
                        polygon.ExteriorRing.Vertices.RemoveAt(_indexOfSelectedVertex);
                        polygon.ExteriorRing.Vertices.Insert(_indexOfSelectedVertex, _map.MapMode.TransformFromScreenToPixelPointAndWorldPoint(location));
                    }
                }
            }
            // The centroid is recomputed after every vertex change.
            _selectedFeatureToDrag.Geometry.UpdateCentroid(true, true);
        }

        private void RestoreBorderColor()
        {
            // Uses Circle when the layer has no symbols, and otherwise the type of the layer's
            // first symbol. Image symbols are never recolored, so points drawn as images keep
            // their look during and after a drag.
            SymbolIconType symbol = SymbolIconType.Circle;
            if (_layer.Symbols != null)
            {
                symbol = ((SimpleSymbol)_layer.Symbols[0]).Type;
            }

            if (_selectedFeatureToDrag.Geometry is Mivolor.Controls.Geometries.Point || _selectedFeatureToDrag.Geometry is AbstractGeometryCollection<Mivolor.Controls.Geometries.Point>)
            {
                if (symbol != SymbolIconType.Image)
                {
                    if (_isStyleChanged)
                    {
                        ((SimpleSymbol)_selectedFeatureToDrag.Symbols[0]).Pens[0].Color = _originalColor;
                    }
                    else
                    {
                        // Feature has no local style, nulling allows usage of default symbology
                        _selectedFeatureToDrag.Symbols = null;
                    }
                }
            }
            else
            {
                if (_isStyleChanged)
                {
                    _selectedFeatureToDrag.Pens[0].Color = _originalColor;
                }
                else
                {
                    // Feature has no local style, nulling allows usage of default symbology
                    _selectedFeatureToDrag.Pens = null;
                }
            }
            _layer.Invalidate();
            _layer.EmitRequestRepaint();
            // Cyan is only a reset value: the next highlight overwrites it whenever
            // _isStyleChanged is set, and it is not read otherwise.
            _originalColor = Color.Cyan;
            _isStyleChanged = false;
        }

        /// <summary>
        /// Turns the edited feature's outline red. If the feature has its own pen or symbol, that
        /// pen is recolored in place and its old color is saved. Otherwise the feature gets a red
        /// clone of the layer's first matching pen or symbol, which leaves the layer defaults
        /// untouched; RestoreBorderColor later removes that clone.
        /// </summary>
        private void HighlightFeatureBorder(Feature feature)
        {
            SymbolIconType symbol = SymbolIconType.Circle;
            if (_layer.Symbols != null)
            {
                symbol = ((SimpleSymbol)_layer.Symbols[0]).Type;
            }

            if (feature.Geometry is Mivolor.Controls.Geometries.Point || feature.Geometry is AbstractGeometryCollection<Mivolor.Controls.Geometries.Point>)
            {
                if (symbol != SymbolIconType.Image)
                {
                    if ((_selectedFeatureToDrag.Symbols != null) && (_selectedFeatureToDrag.Symbols.Count > 0))
                    {
                        _isStyleChanged = true;
                        _originalColor = ((SimpleSymbol)_selectedFeatureToDrag.Symbols[0]).Pens[0].Color;
                        ((SimpleSymbol)_selectedFeatureToDrag.Symbols[0]).Pens[0].Color = Color.Red;
                    }
                    else
                    {
                        List<Symbol> symbols = new List<Symbol>();
                        if (_layer.Symbols != null && _layer.Symbols.Count > 0)
                        {
                            SimpleSymbol baseSymbol = (SimpleSymbol)_layer.Symbols[0];
                            List<Pen> pens = new List<Pen>();
                            // Cloning keeps the layer's shared pen from turning red for every
                            // feature drawn with it.
                            pens.Add((Pen)baseSymbol.Pens[0].Clone());
                            pens[0].Color = Color.Red;
                            symbols.Add(new SimpleSymbol(baseSymbol.Type, baseSymbol.Size, pens, baseSymbol.Brushes));
                            // The scale is copied so the highlighted symbol draws at the same size
                            // as the layer symbol.
                            symbols[0].Scale = baseSymbol.Scale;
                            _selectedFeatureToDrag.Symbols = symbols;
                        }
                    }
                }
            }
            else
            {
                if ((_selectedFeatureToDrag.Pens != null) && (_selectedFeatureToDrag.Pens.Count > 0))
                {
                    _isStyleChanged = true;
                    _originalColor = _selectedFeatureToDrag.Pens[0].Color;
                    _selectedFeatureToDrag.Pens[0].Color = Color.Red;
                }
                else
                {
                    List<Pen> pens = new List<Pen>();
                    Pen basePen = null;
                    if (feature.Geometry is Mivolor.Controls.Geometries.LineString || feature.Geometry is AbstractGeometryCollection<Mivolor.Controls.Geometries.LineString>)
                    {
                        if (_layer.LinePens != null && _layer.LinePens.Count > 0)
                        {
                            basePen = _layer.LinePens[0];
                        }
                    }
                    else
                    {
                        if (_layer.PolygonPens != null && _layer.PolygonPens.Count > 0)
                        {
                            basePen = _layer.PolygonPens[0];
                        }
                    }
                    // If the layer has no matching pen, the feature is not highlighted.
                    if (basePen != null)
                    {
                        // _isStyleChanged stays false on this path, so RestoreBorderColor nulls
                        // Pens instead of writing this color back.
                        _originalColor = basePen.Color;
                        pens.Add((Pen)basePen.Clone());
                        pens[0].Color = Color.Red;
                        _selectedFeatureToDrag.Pens = pens;
                    }
                }
            }
        }

        /// <summary>
        /// Returns false when the button is not pressed, the map or layer is missing, or the layer
        /// is disabled or not editable. A disabled layer also raises InvalidDrawingEvent. Otherwise
        /// only the left button passes, unless InsertVertex set _newVertexState, in which case any
        /// button passes.
        /// </summary>
        private bool IsValid(MouseButton button)
        {
            bool isValid = true;
            if (!_pressed || _map == null || _layer == null || !_layer.Enabled || !_layer.Editable)
            {
                if (_layer != null && !_layer.Enabled && InvalidDrawingEvent != null)
                {
                    InvalidDrawingEvent(this, new System.EventArgs());
                }
                isValid = false;
            }

            if (isValid && !_newVertexState && button != MouseButton.Left)
            {
                isValid = false;
            }

            return isValid;
        }

        /// <summary>
        /// Returns the list index of the first vertex, in list order, that GeometryUtils.Intersects
        /// reports as hit at the screen position, or -1 when no vertex is hit. For a multi-geometry
        /// only its last member is searched.
        /// </summary>
        private int SearchIndexOfVertex(Feature feature, Point location)
        {
            try
            {
                int index = -1;
                List<Mivolor.Controls.Geometries.Point> points = null;
                if (feature.Geometry is Mivolor.Controls.Geometries.LineString || feature.Geometry is AbstractGeometryCollection<Mivolor.Controls.Geometries.LineString>)
                {
                    Mivolor.Controls.Geometries.LineString lineString = GetLineString(feature);
                    points = lineString.Vertices;
                }
                else
                {
                    if (feature.Geometry is Mivolor.Controls.Geometries.Polygon || feature.Geometry is AbstractGeometryCollection<Mivolor.Controls.Geometries.Polygon>)
                    {
                        Mivolor.Controls.Geometries.Polygon polygon = GetPolygon(feature);
                        if (polygon != null)
                        {
                            points = polygon.ExteriorRing.Vertices;
                        }
                    }
                }
                foreach (Mivolor.Controls.Geometries.Point p in points)
                {
                    bool selected = GeometryUtils.Intersects(p, location.X, location.Y, _map.MapMode);

                    if (selected)
                    {
                        index = points.IndexOf(p);
                        break;
                    }
                }
                return index;
            }
            catch (System.Exception ex)
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, ex.ToString());
                return 0;
            }
        }

        /// <summary>
        /// Returns the segment index reported by FindLastIndexOfLineSegment for a line or polygon,
        /// and -1 for any other geometry. Only GetRegion uses it.
        /// </summary>
        private int SearchIndexOfEdge(Feature feature, Point location)
        {
            int index = -1;
            if (feature.Geometry is Mivolor.Controls.Geometries.LineString || feature.Geometry is AbstractGeometryCollection<Mivolor.Controls.Geometries.LineString>)
            {
                index = GetLineString(feature).FindLastIndexOfLineSegment(_map.MapMode, location.X, location.Y);
            }
            else
            {
                if (feature.Geometry is Mivolor.Controls.Geometries.Polygon || feature.Geometry is AbstractGeometryCollection<Mivolor.Controls.Geometries.Polygon>)
                {
                    index = GetPolygon(feature).FindLastIndexOfLineSegment(_map.MapMode, location.X, location.Y);
                }
            }
            return index;
        }

        /// <summary>
        /// Returns a plain Polygon as it is. For a polygon collection it returns the last member,
        /// so vertex edits on a multi-polygon only ever touch that member. Callers check the
        /// geometry type before calling.
        /// </summary>
        private Mivolor.Controls.Geometries.Polygon GetPolygon(Feature feature)
        {
            Mivolor.Controls.Geometries.Polygon polygon = null;
            if (feature.Geometry is Mivolor.Controls.Geometries.Polygon)
            {
                polygon = feature.Geometry as Mivolor.Controls.Geometries.Polygon;
            }
            else
            {
                System.Collections.ObjectModel.ReadOnlyCollection<Mivolor.Controls.Geometries.Polygon> collection = (feature.Geometry as AbstractGeometryCollection<Mivolor.Controls.Geometries.Polygon>).Collection;
                polygon = collection[collection.Count - 1];
            }
            return polygon;
        }

        /// <summary>
        /// Same rule as GetPolygon: a plain LineString is returned as it is, and for a line
        /// collection only its last member is returned.
        /// </summary>
        private Mivolor.Controls.Geometries.LineString GetLineString(Feature feature)
        {
            Mivolor.Controls.Geometries.LineString lineString = null;
            if (feature.Geometry is Mivolor.Controls.Geometries.LineString)
            {
                lineString = feature.Geometry as Mivolor.Controls.Geometries.LineString;
            }
            else
            {
                System.Collections.ObjectModel.ReadOnlyCollection<Mivolor.Controls.Geometries.LineString> collection = (feature.Geometry as AbstractGeometryCollection<Mivolor.Controls.Geometries.LineString>).Collection;
                lineString = collection[collection.Count - 1];
            }
            return lineString;
        }

        /// <summary>
        /// Inserts a vertex at the screen position into the last feature hit, at the index
        /// FindLastIndexOfLineSegment reports. It then sets the same state a mouse-down would, so
        /// the following moves drag the new vertex and the next mouse-up completes the edit and
        /// raises EditVertexCompleted. Because _newVertexState is set, that drag may run with any
        /// mouse button.
        /// </summary>
        public void InsertVertex(int x, int y)
        {
            MapMode mode = Map.MapMode;
            int index = -1;
            Point location = new Point(x, y);
            List<Feature> listOfFeatures = _layer.SelectGeometries(mode, x, y);
            if (listOfFeatures.Count > 0)
            {
                Feature feature = listOfFeatures[listOfFeatures.Count - 1];
                if (feature.Geometry is Mivolor.Controls.Geometries.LineString || feature.Geometry is AbstractGeometryCollection<Mivolor.Controls.Geometries.LineString>)
                {
                    Mivolor.Controls.Geometries.LineString lineString = GetLineString(feature);
                    index = lineString.FindLastIndexOfLineSegment(mode, x, y);
                    if (index >= 0)
                    {
                        lineString.Vertices.Insert(index, mode.TransformFromScreenToPixelPointAndWorldPoint(location));
                    }
                }
                else if (feature.Geometry is Mivolor.Controls.Geometries.Polygon || feature.Geometry is AbstractGeometryCollection<Mivolor.Controls.Geometries.Polygon>)
                {
                    Mivolor.Controls.Geometries.Polygon polygon = GetPolygon(feature);
                    index = polygon.FindLastIndexOfLineSegment(mode, x, y);
                    if (index >= 0)
                    {
                        polygon.ExteriorRing.Vertices.Insert(index, mode.TransformFromScreenToPixelPointAndWorldPoint(location));
                    }
                }

                // The feature is selected and highlighted even when no segment was hit (index -1);
                // OnMapMove then leaves its shape unchanged because the index is negative.
                _newVertexState = true;
                _isMouseDown = true;
                _selectedFeatureToDrag = feature;
                _indexOfSelectedVertex = index;
                HighlightFeatureBorder(feature);
                if (index >= 0)
                {
                    UpdateLineAndPolygonGeometry(location);
                }
                feature.Geometry.UpdateCentroid(true, true);

                _layer.Invalidate();
                _layer.EmitRequestRepaint();
            }
        }

        /// <summary>
        /// Classifies a screen position on the last feature hit. Vertex takes precedence over Edge,
        /// and None is returned when no feature is hit or neither test succeeds.
        /// </summary>
        public SelectedRegion GetRegion(int x, int y)
        {
            SelectedRegion region = SelectedRegion.None;
            List<Feature> listOfFeatures = _layer.SelectGeometries(_map.MapMode, x, y);
            if (listOfFeatures.Count > 0)
            {
                Feature feature = listOfFeatures[listOfFeatures.Count - 1];
                Point location = new Point(x, y);
                int index = SearchIndexOfVertex(feature, location);
                if (index >= 0)
                {
                    region = SelectedRegion.Vertex;
                }
                else
                {
                    index = SearchIndexOfEdge(feature, location);
                    if (index >= 0)
                    {
                        region = SelectedRegion.Edge;
                    }
                }
            }
            return region;
        }

        /// <summary>
        /// Deletes the vertex under the screen position from the last feature hit. A shape left
        /// with too few vertices is removed from the layer entirely.
        /// </summary>
        public void RemoveVertex(int x, int y)
        {
            List<Feature> listOfFeatures = _layer.SelectGeometries(_map.MapMode, x, y);
            List<Mivolor.Controls.Geometries.Point> points = null;
            
            if (listOfFeatures.Count > 0)
            {
                // Minimum vertex count: 2 for lines, and 3 for polygon rings counted after their
                // closing copy is removed.
                int minVertici = 2;
                Feature feature = listOfFeatures[listOfFeatures.Count - 1];
                if (feature.Geometry is Mivolor.Controls.Geometries.LineString || feature.Geometry is AbstractGeometryCollection<Mivolor.Controls.Geometries.LineString>)
                {
                    Mivolor.Controls.Geometries.LineString lineString = GetLineString(feature);
                    points = lineString.Vertices;
                }
                else
                {
                    if (feature.Geometry is Mivolor.Controls.Geometries.Polygon || feature.Geometry is AbstractGeometryCollection<Mivolor.Controls.Geometries.Polygon>)
                    {
                        Mivolor.Controls.Geometries.Polygon polygon = GetPolygon(feature);
                        points = polygon.ExteriorRing.Vertices;
                        minVertici = 3;
                        // The closing copy is stripped first so the count reflects distinct
                        // corners. For example, A,B,C,A becomes A,B,C; removing B leaves 2
                        // vertices, which is fewer than 3, so the ring is cleared and the feature
                        // is deleted.
                        if (points[0].Equals(points[points.Count - 1]))
                            points.RemoveAt(points.Count - 1);
                    }
                    else
                    {
                        // Points and any other geometry types are left unchanged, with no repaint.
                        return;
                    }
                }

                int index = SearchIndexOfVertex(feature, new Point(x, y));
                if (index >= 0)
                {
                    points.RemoveAt(index);
                    if (points.Count < minVertici)
                    {
                        points.Clear();
                        _layer.DeleteFeature(feature);
                    }
                }
                // Bounds are recomputed because a removal can shrink the layer's extent. This step
                // and the repaint run even when no vertex was hit.
                _layer.UpdateBounds();
                _layer.Invalidate();
                _layer.EmitRequestRepaint();
            }
        }
    }
}

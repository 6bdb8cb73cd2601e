/*
 * Lets the user change a vector layer feature's geometry by dragging with the mouse, and inserts
 * or removes vertices on request. The constructor hooks the map's mouse down, move and up events.
 * A mouse down picks the last feature from the layer's hit test, records which vertex was hit and
 * turns the feature's pen red; each move rewrites that vertex (or the whole point) and redraws;
 * mouse up raises EditVertexCompleted, restores the color and clears the drag state. InsertVertex
 * enters the same drag state without a mouse down, and IsValid gates every mouse handler on the
 * button being pressed and the layer being enabled and editable.
 */
using System;
using System.Collections.Generic;
using System.Xml.XPath;
using System.Drawing;
using System.Windows.Forms;

namespace Fentafen.Mivolor.Controls
{
    /// <summary>
    /// Represents a class that passes an information from the 'EditVertexMapButton'.
    /// </summary>
    public class EditVertexEventArgs : EventArgs
    {
        private Feature _feature;
        /// <summary>
        /// Creates 'EditVertexEventArgs' with this param. 
        /// </summary>
        /// <param name="feature">a feature element</param>
        public EditVertexEventArgs(Feature feature)
        {
            _feature = feature;
        }

        /// <summary>
        /// Gets a feature element.
        /// </summary>
        public Feature Feature
        {
            get { return _feature; }
        }
    }

    /// <summary>
    /// Represents a class used to edit geometry of a selected feature by mouse movement.
    /// Available for the LineString, Polygon, Point and MultiPoint features that belong to the VectorLayer.
    /// </summary>
    public class EditVertexMapButton : IMapButton
    {
        /// <summary>
        /// When false, IsValid rejects every mouse event, so no editing happens.
        /// </summary>
        private bool _pressed;
        private Map _map;
        private Layers.Vector.VectorLayer _layer;
        /// <summary>
        /// Set by a mouse down that passed IsValid, even if no feature was hit, or by InsertVertex;
        /// mouse up is ignored until it is true.
        /// </summary>
        private bool _isMouseDown;
        /// <summary>
        /// The feature being dragged; null means idle. Mouse down is ignored while it is set, and
        /// move and up are ignored while it is null.
        /// </summary>
        private Feature _selectedFeatureToDrag;
        /// <summary>
        /// True when the feature had its own pen or symbol and only its color was made red, so
        /// RestoreBorderColor puts back _originalColor instead of dropping the feature's pens or
        /// symbols.
        /// </summary>
        private bool _isStyleChanged;
        private Color _originalColor;
        /// <summary>
        /// Index into the line's or exterior ring's vertex list of the vertex being dragged; -1
        /// means none, and then moves redraw without changing a line or polygon.
        /// </summary>
        private int _indexOfSelectedVertex = -1;
        /// <summary>
        /// Set only by InsertVertex; while true, IsValid accepts any mouse button rather than only
        /// the left one. Cleared on mouse up.
        /// </summary>
        private bool _newVertexState = false;

        /// <summary>
        /// Occurs when a vertex is moved and passes a message that there is an incorrect topology.
        /// </summary>
        public event InvalidDrawingHandler InvalidDrawingEvent;
        /// <summary>
        /// Raised on mouse up after a drag, carrying the edited feature; handlers run before the
        /// highlight color is restored.
        /// </summary>
        public event EditVertexEventHandler EditVertexCompleted;

        /// <summary>
        /// Constructs the 'EditVertexMapButton' with this param. 
        /// </summary>
        /// <param name="map">a map instance</param>
        public EditVertexMapButton(Map map)
            : base()
        {
            // The map must be non-null here because its events are subscribed at once; the
            // handlers stay attached until UnregisterMap.
            _map = map;
            _map.MapMouseDown += new MapMouseEventHandler(OnMapMouseDown);
            _map.MapMouseUp += new MapMouseEventHandler(OnMapMouseUp);
            _map.MapMove += new MapMouseEventHandler(OnMapMove);
        }

        /// <summary>
        /// Gets a map instance.
        /// </summary>
        public Map Map
        {
            get { return _map; }
        }

        /// <summary>
        /// Gets or sets a VectorLayer instance
        /// </summary>
        public Layers.Vector.VectorLayer VectorLayer
        {
            get { return _layer; }
            set
            {
                InvalidateCurrentOperation();
                _layer = value;
            }
        }

        /// <summary>
        /// Releases all resources
        /// </summary>
        public override void UnregisterMap()
        {
            // Removing a newly created delegate works because delegates compare equal when they
            // wrap the same method on the same instance; without this call the map keeps invoking
            // these handlers.
            _map.MapMouseDown -= new MapMouseEventHandler(OnMapMouseDown);
            _map.MapMouseUp -= new MapMouseEventHandler(OnMapMouseUp);
            _map.MapMove -= new MapMouseEventHandler(OnMapMove);
        }

        /// <summary>
        /// Enables or disables the 'EditVertexMapButton'.
        /// </summary>
        public override bool Pressed
        {
            get { return _pressed; }
            set
            {
                // OnPressedChanged is raised on every set, including when the value does not
                // change.
                _pressed = value;
                if (!_pressed)
                {
                    InvalidateCurrentOperation();
                }
                OnPressedChanged(new System.EventArgs());
            }
        }

        /// <summary>
        /// Gets a map cursor. 
        /// One for the Map enable is a cross, for otherwise there is a 'no' . 
        /// </summary>
        public override System.Windows.Forms.Cursor MapCursor
        {
            get
            {
                //return the cross icon when the EditVertexMapButton activated in the case where VectorLayer enable to any search, otherwise return the no icon
                if (_map != null && _layer != null && _layer.Enabled)
                {
                    return Cursors.Cross;
                }
                return Cursors.No;
            }
        }

        /// <summary>
        /// Invalidates the map operation.
        /// </summary>
        public override void InvalidateCurrentOperation()
        {
        }

        private void OnMapMove(object sender, MapMouseEventArgs e)
        {
            // Nothing is being dragged, so moves are ignored until a mouse down or InsertVertex
            // selects a feature.
            if (_selectedFeatureToDrag == null)
            {
                return;
            }

            // IsValid may raise InvalidDrawingEvent here if the layer was disabled during a drag.
            if (!IsValid(e.ChangedButton))
            {
                return;
            }

            //continue to edit feature geometry when mouse is still down
            if (_selectedFeatureToDrag != null)
            {
                // A Point or MultiPoint moves as a whole; lines and polygons need a hit vertex
                // index.
                if (_selectedFeatureToDrag.Geometry is Geometries.Point || _selectedFeatureToDrag.Geometry is Geometries.MultiPoint)
                {
                    // For a MultiPoint this replaces the entire geometry with a single Point at
                    // the cursor.
                    UpdatePointGeometry(e.Location);
                }
                else if (_indexOfSelectedVertex >= 0)
                {
                    UpdateLineAndPolygonGeometry(e.Location);
                }

                // Redraws on every move so the edited shape follows the cursor.
                _layer.Draw();
            }
        }

        private void OnMapMouseUp(object sender, MapMouseEventArgs e)
        {
            if (_selectedFeatureToDrag == null)
            {
                return;
            }
            if (!_isMouseDown)
            {
                return;
            }

            if (!IsValid(e.ChangedButton))
            {
                return;
            }

            _isMouseDown = false;

            //notify others through edit vertex completed event 
            EditVertexEventArgs args = new EditVertexEventArgs(_selectedFeatureToDrag);
            if (EditVertexCompleted != null)
            {
                EditVertexCompleted(this, args);
            }

            //return the border color of before and deselect the selected feature
            RestoreBorderColor();
            // Clearing these returns the button to idle, so the next mouse down can pick a feature
            // and left-button-only checking resumes.
            _selectedFeatureToDrag = null;
            _indexOfSelectedVertex = -1;
            _newVertexState = false;
        }

        private void OnMapMouseDown(object sender, MapMouseEventArgs e)
        {
            if (_selectedFeatureToDrag != null)
            {
                return;
            }

            if (!IsValid(e.ChangedButton))
            {
                return;
            }

            // Set before the hit test, so it stays true even when nothing is hit.
            _isMouseDown = true;
            // When several features lie under the click, the last one in the returned list is
            // edited.
            List<Feature> features = _layer.SelectGeometries(e.X, e.Y);
            if (features.Count > 0)
            {
                bool isSelected = false;
                Feature selectFeature = features[features.Count - 1];
                // Points are dragged whole and need no vertex hit.
                if (selectFeature.Geometry is Geometries.Point || selectFeature.Geometry is Geometries.MultiPoint)
                {
                    isSelected = true;
                }
                else
                {
                    if (selectFeature.Geometry is Geometries.Polygon || selectFeature.Geometry is Geometries.MultiPolygon)
                    {
                        // If the ring ends with a copy of its first vertex, that copy is dropped
                        // from the vertex list before the hit search, so the corner has a single
                        // entry to drag.
                        List<Geometries.Point> reducedPoints = GetPolygon(selectFeature).ExteriorRing.Vertices;
                        if (reducedPoints[0].Equals(reducedPoints[reducedPoints.Count - 1]))
                        {
                            reducedPoints.RemoveAt(reducedPoints.Count - 1);
                        }
                    }
                    // A line or polygon is selected only when the click lands on one of its
                    // vertices; a click on an edge or the interior, or on another geometry type,
                    // leaves it unselected.
                    _indexOfSelectedVertex = SearchIndexOfVertex(selectFeature, e.Location);
                    isSelected = _indexOfSelectedVertex >= 0;
                }

                if (isSelected)
                {
                    // Must be assigned before HighlightFeatureBorder, which recolors this field
                    // rather than its parameter.
                    _selectedFeatureToDrag = selectFeature;
                    HighlightFeatureBorder(selectFeature);
                }
                // Draws even when no feature was selected.
                _layer.Draw();
            }
        }

        private void UpdatePointGeometry(Point location)
        {
            // The screen location is converted to a map point, passing null as the third argument.
            Geometries.Point point = Geometries.Extensions.TransformPoint(location, _map, null);

            _selectedFeatureToDrag.Geometry = point;
        }

        private void UpdateLineAndPolygonGeometry(Point location)
        {
            // For a MultiLineString only its last line is edited.
            if (_selectedFeatureToDrag.Geometry is Geometries.LineString || _selectedFeatureToDrag.Geometry is Geometries.MultiLineString)
            {
                Geometries.LineString line = GetLineString(_selectedFeatureToDrag);
                List<Geometries.Point> vertices = line.Vertices;
                // The list's last vertex is passed to the transform; a line with a single vertex
                // is left unchanged.
                Geometries.Point point = Geometries.Extensions.TransformPoint(location, _map, vertices[vertices.Count - 1]);
                if (vertices.Count > 1)
                {
                    vertices.RemoveAt(_indexOfSelectedVertex);
                    vertices.Insert(_indexOfSelectedVertex, point);
                }
            }
            else if (_selectedFeatureToDrag.Geometry is Geometries.Polygon || _selectedFeatureToDrag.Geometry is Geometries.MultiPolygon)
            {
                // For a MultiPolygon only the exterior ring of its last polygon is edited.
                Geometries.Polygon polygon = GetPolygon(_selectedFeatureToDrag);
                List<Geometries.Point> reducedPoints = polygon.ExteriorRing.Vertices;
                Geometries.Point point = Geometries.Extensions.TransformPoint(location, _map, reducedPoints[reducedPoints.Count - 1]);
                // A ring with two or fewer vertices is not edited.
                if (reducedPoints.Count > 2)
                {
                    // Remove then insert at the same index replaces the vertex in place, e.g.
                    // index 1 of [A, B, C] becomes [A, P, C].
                    reducedPoints.RemoveAt(_indexOfSelectedVertex);
                    reducedPoints.Insert(_indexOfSelectedVertex, point);
                }
            }
        }

        private void RestoreBorderColor()
        {
            // The layer's first symbol decides the rules; Circle is assumed when the layer has no
            // symbols. Image symbols were never recolored, so they are left alone.
            SymbolIconType type = SymbolIconType.Circle;
            if (_layer.Symbols != null)
            {
                type = (_layer.Symbols[0] as SimpleSymbol).Type;
            }
            if (_selectedFeatureToDrag.Geometry is Geometries.Point || _selectedFeatureToDrag.Geometry is Geometries.MultiPoint)
            {
                if (type != SymbolIconType.Image)
                {
                    if (_isStyleChanged)
                    {
                        (_selectedFeatureToDrag.Symbols[0] as SimpleSymbol).Pens[0].Color = _originalColor;
                    }
                    else
                    {
                        // Without a changed style the symbol list came from
                        // HighlightFeatureBorder, so it is removed from the feature.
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
                    // Likewise drops the pen list copied from the layer during highlighting.
                    _selectedFeatureToDrag.Pens = null;
                }
            }

            _layer.Draw();

            //reset variables
            _originalColor = Color.Cyan;
            _isStyleChanged = false;
        }

        private void HighlightFeatureBorder(Feature feature)
        {
            // Turns the feature red: an existing first symbol pen or first pen is recolored and
            // its old color saved; otherwise a red copy of the layer's first symbol pen, or of its
            // first line or polygon pen, is attached to the feature.
            SymbolIconType type = SymbolIconType.Circle;
            if (_layer.Symbols != null)
            {
                type = (_layer.Symbols[0] as SimpleSymbol).Type;
            }
            if (feature.Geometry is Geometries.Point || feature.Geometry is Geometries.MultiPoint)
            {
                //handle for external symbol file(*.png, *.img file)
                if (type != SymbolIconType.Image)
                {
                    if (_selectedFeatureToDrag.Symbols != null && _selectedFeatureToDrag.Symbols.Count > 0)
                    {
                        _isStyleChanged = true;
                        _originalColor = (_selectedFeatureToDrag.Symbols[0] as SimpleSymbol).Pens[0].Color;
                        (_selectedFeatureToDrag.Symbols[0] as SimpleSymbol).Pens[0].Color = Color.Red;
                    }
                    else
                    {
                        List<Symbol> symbolGraphics = new List<Symbol>();

                        if (_layer.Symbols != null && _layer.Symbols.Count > 0)
                        {
                            SimpleSymbol symbol = _layer.Symbols[0] as SimpleSymbol;
                            List<Pen> pens = new List<Pen>();
                            // The pen is cloned so turning it red leaves the layer's own symbol
                            // unchanged; type, size, brushes and scale are copied so only the
                            // color differs.
                            pens.Add(symbol.Pens[0].Clone() as Pen);
                            pens[0].Color = Color.Red;
                            symbolGraphics.Add(new SimpleSymbol(symbol.Type, symbol.Size, pens, symbol.Brushes));
                            symbolGraphics[0].Scale = symbol.Scale;
                            _selectedFeatureToDrag.Symbols = symbolGraphics;
                        }
                    }
                }
            }
            else
            {
                if (_selectedFeatureToDrag.Pens != null && _selectedFeatureToDrag.Pens.Count > 0)
                {
                    _isStyleChanged = true;
                    _originalColor = _selectedFeatureToDrag.Pens[0].Color;
                    _selectedFeatureToDrag.Pens[0].Color = Color.Red;
                }
                else
                {
                    List<Pen> pens = new List<Pen>();
                    Pen pen = null;
                    // Lines take the layer's first line pen; polygons and any other non-point type
                    // take its first polygon pen.
                    if (feature.Geometry is Geometries.LineString || feature.Geometry is Geometries.MultiLineString)
                    {
                        if (_layer.LinePens != null && _layer.LinePens.Count > 0)
                        {
                            pen = _layer.LinePens[0];
                        }
                    }
                    else
                    {
                        if (_layer.PolygonPens != null && _layer.PolygonPens.Count > 0)
                        {
                            pen = _layer.PolygonPens[0];
                        }
                    }
                    // If the layer has no suitable pen, the feature gets no highlight.
                    if (pen != null)
                    {
                        // _originalColor is recorded but _isStyleChanged stays false, so restoring
                        // removes this pen list instead of recoloring it.
                        _originalColor = pen.Color;
                        pens.Add(pen.Clone() as Pen);
                        pens[0].Color = Color.Red;
                        _selectedFeatureToDrag.Pens = pens;
                    }
                }
            }
        }

        private bool IsValid(MouseButton button)
        {
            bool isValid = true;
            // Any missing prerequisite rejects the event; InvalidDrawingEvent is raised only when
            // the layer exists but is disabled.
            if (!_pressed || _map == null || _layer == null || !_layer.Enabled || !_layer.Editable)
            {

                if (_layer != null && !_layer.Enabled && InvalidDrawingEvent != null)
                {
                    InvalidDrawingEvent(this, new EventArgs());
                }

                isValid = false;
            }
            // Outside a drag begun by InsertVertex, only the left button counts.
            if (isValid && !_newVertexState)
            {
                if (button != MouseButton.Left)
                {
                    isValid = false;
                }
            }
            return isValid;
        }

        private int SearchIndexOfVertex(Feature feature, Point location)
        {
            // Returns the index of the first vertex whose ContainsPoint test hits the screen
            // location, or -1 when none does or the geometry is not a line or polygon; for multi
            // geometries only the last part is searched.
            int vertexIndex = -1;
            List<Geometries.Point> reducedPoints = null;
            if (feature.Geometry is Geometries.LineString || feature.Geometry is Geometries.MultiLineString)
            {
                Geometries.LineString line = GetLineString(feature);
                reducedPoints = line.Vertices;
            }
            else if (feature.Geometry is Geometries.Polygon || feature.Geometry is Geometries.MultiPolygon)
            {
                Geometries.Polygon polygon = GetPolygon(feature);
                reducedPoints = polygon.ExteriorRing.Vertices;
            }
            if (reducedPoints == null)
            {
                return vertexIndex;
            }
            foreach (Geometries.Point pointEx in reducedPoints)
            {
                if (pointEx.ContainsPoint(_map, location.X, location.Y))
                {
                    vertexIndex = reducedPoints.IndexOf(pointEx);
                    break;
                }
            }
            return vertexIndex;
        }

        private int SearchIndexOfEdge(Feature feature, Point location)
        {
            // Asks the line or polygon for the segment under the location; -1 for any other
            // geometry type.
            int edgeIndex = -1;
            if (feature.Geometry is Geometries.LineString || feature.Geometry is Geometries.MultiLineString)
            {
                Geometries.LineString line = GetLineString(feature);
                edgeIndex = line.FindLastIndexOfLineSegment(_map, location.X, location.Y);
            }
            else if (feature.Geometry is Geometries.Polygon || feature.Geometry is Geometries.MultiPolygon)
            {
                Geometries.Polygon polygon = GetPolygon(feature);
                edgeIndex = polygon.FindLastIndexOfLineSegment(_map, location.X, location.Y);
            }
            return edgeIndex;
        }

        private Geometries.Polygon GetPolygon(Feature feature)
        {
            // Returns the polygon itself or the last polygon of a MultiPolygon; callers must check
            // the type first, since any other geometry makes the cast null and the property access
            // throws.
            Geometries.Polygon polygon = null;
            if (feature.Geometry is Geometries.Polygon)
            {
                polygon = feature.Geometry as Geometries.Polygon;
            }
            else
            {
                List<Geometries.Polygon> polygons = (feature.Geometry as Geometries.MultiPolygon).Polygons;
                polygon = polygons[polygons.Count - 1];
            }
            return polygon;
        }

        private Geometries.LineString GetLineString(Feature feature)
        {
            // Returns the line itself or the last line of a MultiLineString; any other geometry
            // makes the cast null and the property access throws.
            Geometries.LineString line = null;
            if (feature.Geometry is Geometries.LineString)
            {
                line = feature.Geometry as Geometries.LineString;
            }
            else
            {
                List<Geometries.LineString> lines = (feature.Geometry as Geometries.MultiLineString).LineStrings;
                line = lines[lines.Count - 1];
            }
            return line;
        }

        /// <summary>
        /// Insert a vertex.
        /// </summary>
        /// <param name="x">X location</param>
        /// <param name="y">Y location</param>
        public void InsertVertex(int x, int y)
        {
            // Inserts a point into the segment under (x, y) of the last feature hit, then sets the
            // same drag state a mouse down would, so later moves drag the new vertex and a mouse
            // up of any button finishes it.
            int vertexIndex = -1;
            Point locationPoint = new Point(x, y);
            Geometries.Point newPoint = null;
            List<Feature> selectingFeatures = _layer.SelectGeometries(x, y);
            if (selectingFeatures.Count > 0)
            {
                Feature selectFeature = selectingFeatures[selectingFeatures.Count - 1];
                if (selectFeature.Geometry is Geometries.LineString || selectFeature.Geometry is Geometries.MultiLineString)
                {
                    Geometries.LineString line = GetLineString(selectFeature);
                    // The returned segment index is used as the insert position, so the new point
                    // goes before the vertex currently at that index.
                    vertexIndex = line.FindLastIndexOfLineSegment(_map, x, y);
                    if (vertexIndex >= 0)
                    {
                        newPoint = Geometries.Extensions.TransformPoint(locationPoint, _map, null);
                        line.Vertices.Insert(vertexIndex, newPoint);
                    }
                }
                else if (selectFeature.Geometry is Geometries.Polygon || selectFeature.Geometry is Geometries.MultiPolygon)
                {
                    Geometries.Polygon polygon = GetPolygon(selectFeature);
                    vertexIndex = polygon.FindLastIndexOfLineSegment(_map, x, y);
                    if (vertexIndex >= 0)
                    {
                        newPoint = Geometries.Extensions.TransformPoint(locationPoint, _map, null);
                        // The point goes straight into the exterior ring; no closing duplicate is
                        // stripped here.
                        polygon.ExteriorRing.Vertices.Insert(vertexIndex, newPoint);
                    }
                }

                // Drag state is set whenever a feature was hit, even if nothing was inserted; a
                // Point or MultiPoint then follows later moves, while a line or polygon with index
                // -1 is only redrawn.
                _newVertexState = true;
                _isMouseDown = true;
                _selectedFeatureToDrag = selectFeature;
                _indexOfSelectedVertex = vertexIndex;

                HighlightFeatureBorder(selectFeature);
                if (vertexIndex >= 0)
                {
                    // Places the new vertex through the same path a mouse move uses.
                    UpdateLineAndPolygonGeometry(locationPoint);
                }
                _layer.Draw();
            }
        }

        /// <summary>
        /// Gets a region of selected location, ex:edge, vertex. 
        /// </summary>
        /// <param name="x">X location</param>
        /// <param name="y">Y location</param>
        /// <returns>Region</returns>
        public SelectedRegion GetRegion(int x, int y)
        {
            // A vertex hit wins over an edge hit; None means no feature was hit, or neither a
            // vertex nor an edge.
            SelectedRegion region = SelectedRegion.None;
            List<Feature> selectingFeatures = _layer.SelectGeometries(x, y);
            if (selectingFeatures.Count > 0)
            {
                Feature selectFeature = selectingFeatures[selectingFeatures.Count - 1];
                Point locationPoint = new Point(x, y);
                int index = SearchIndexOfVertex(selectFeature, locationPoint);
                if (index >= 0)
                {
                    region = SelectedRegion.Vertex;
                }
                else
                {
                    index = SearchIndexOfEdge(selectFeature, locationPoint);
                    if (index >= 0)
                    {
                        region = SelectedRegion.Edge;
                    }
                }
            }
            return region;
        }

        /// <summary>
        /// Remove a vertex.
        /// </summary>
        /// <param name="x">X location</param>
        /// <param name="y">Y location</param>
        public void RemoveVertex(int x, int y)
        {
            // Removes the vertex under (x, y) from the last feature hit, deleting the whole
            // feature when too few vertices remain.
            List<Feature> selectingFeatures = _layer.SelectGeometries(x, y);
            List<Geometries.Point> reducedPoints = null;
            if (selectingFeatures.Count > 0)
            {
                // Minimum vertex count for a line; polygons raise it to 3.
                int minVerticesCount = 2;
                Feature selectFeature = selectingFeatures[selectingFeatures.Count - 1];
                if (selectFeature.Geometry is Geometries.LineString || selectFeature.Geometry is Geometries.MultiLineString)
                {
                    Geometries.LineString line = GetLineString(selectFeature);
                    reducedPoints = line.Vertices;
                }
                else if (selectFeature.Geometry is Geometries.Polygon || selectFeature.Geometry is Geometries.MultiPolygon)
                {
                    Geometries.Polygon polygon = GetPolygon(selectFeature);
                    reducedPoints = polygon.ExteriorRing.Vertices;
                    minVerticesCount = 3;
                    // The closing copy of the first vertex is dropped so it does not count toward
                    // the minimum: a triangle stored as 4 points becomes 3, and removing one
                    // corner leaves 2, which deletes the feature.
                    if (reducedPoints[0].Equals(reducedPoints[reducedPoints.Count - 1]))
                    {
                        reducedPoints.RemoveAt(reducedPoints.Count - 1);
                    }
                }
                else
                {
                    // Points and other types have no removable vertices; returns without
                    // redrawing.
                    return;
                }
                int vertexIndex = SearchIndexOfVertex(selectFeature, new Point(x, y));
                if (vertexIndex >= 0)
                {
                    reducedPoints.RemoveAt(vertexIndex);
                    if (reducedPoints.Count < minVerticesCount)
                    {
                        // The vertex list is emptied before the feature is removed from the layer.
                        reducedPoints.Clear();
                        _layer.DeleteFeature(selectFeature);
                    }
                }
                // Bounds are refreshed and the layer redrawn even when no vertex was hit.
                _layer.UpdateBounds();
                _layer.Draw();
            }
        }
    }

}

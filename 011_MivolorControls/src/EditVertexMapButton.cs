using System;
using System.Drawing;
using System.Collections.Generic;
using System.Linq;
using System.Collections.ObjectModel;
using System.Windows.Forms;
using System.Windows.Controls;

using Mivolor.Controls.Geometries;
using Mivolor.Controls.Utils;

namespace Mivolor.Controls
{
    /// <summary>
    /// Someone with a map trigger this one processes vertices over there.
    /// Adding a new vertex into a collection, remove an existing vertex, move from one place to another
    /// </summary>
    public class EditVertexMapButton : IMapButton
    {
        private bool _pressed;
        private Map _map;
        private VectorLayer _layer;
        private bool _isMouseDown;

        /// <summary>
        /// Non-null while a drag is in progress. It is set on mouse down when a vertex or point is
        /// hit, or by InsertVertex, and cleared on mouse up. Further mouse downs are ignored while
        /// it is set.
        /// </summary>
        private Feature _selectedFeatureToDrag = null;

        /// <summary>
        /// Used in tracking event if the target feature does not have proper styles for editing.
        /// </summary>
        private bool _isStyleChanged = false;

        /// <summary>
        /// Used in tracking event if the target feature does not have proper styles for editing.
        /// </summary>
        private System.Drawing.Color _originalColor;

        /// <summary>
        /// Flag indicating that a vertex has been inserted by InsertVertex() method.
        /// </summary>
        private bool _newVertexState = false;

        /// <summary>
        /// Index into the vertices of the edited line string or exterior ring, or -1 when no vertex
        /// is held. Points do not use it.
        /// </summary>
        private int _indexOfSelectedVertex = -1;

        /// <summary>
        /// The constructor of EditVertexMapButton
        /// </summary>
        /// <param name="map">The target map</param>
        public EditVertexMapButton(Map map)
		{
            _map = map;
            // The handlers stay attached for the life of the button until UnregisterMap detaches
            // them. Each handler checks the tool state through IsValid itself.
            _map.MapMouseDown += new MapMouseEventHandler(OnMapMouseDown);
            _map.MapMouseUp += new MapMouseEventHandler(OnMapMouseUp);
            _map.MapMove += new MapMouseEventHandler(OnMapMove);
        }
        
        /// <summary>
        /// Access to the Map instance.
        /// </summary>
        public Map Map
        {
            get
            {
                return _map;
            }
        }
	

        /// <summary>
        /// The VectorLayer which has a target Feature instance.
        /// </summary>
        public VectorLayer VectorLayer
        {
            get
            {
                return _layer;
            }
            set
            {
                InvalidateCurrentOperation();
                _layer = value;
            }
        }

        /// <summary>
        /// Release resources held 
        /// or other procedures to notify the Map should be in this method.
        /// </summary>
        public override void UnregisterMap()
        {
            // Removing a fresh delegate works because delegates compare equal by target and
            // method.
            _map.MapMouseDown -= new MapMouseEventHandler(OnMapMouseDown);
            _map.MapMouseUp -= new MapMouseEventHandler(OnMapMouseUp);
            _map.MapMove -= new MapMouseEventHandler(OnMapMove);
        }
        
        /// <summary>
        /// This property will be changed only by IMapTool interface.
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
                if (!_pressed )  InvalidateCurrentOperation();
                OnPressedChanged(new EventArgs());
            }
        }
	

         /// <summary>
        /// If the current tool is the one that the user can use for the target vectorlayer,
        /// set Cursors.Cross and Cursors.No, otherwise.
        /// </summary>
        override public Cursor MapCursor
        {
            get
            {
                if (_map != null && _layer != null && _layer.Enabled)
                {
                    return Cursors.Cross;
                }
                return Cursors.No;
            }
        }
         

        /// <summary>
        /// Called when the current editing operation is to be invalidated.
        /// No tentative editing is kept here, so there is nothing to discard.
        /// </summary>
        override public void InvalidateCurrentOperation()
        {
            if (_map == null || _layer == null) return;
        }


        /// <summary>
        /// Just registered as a map button event handler for MouseMove event.
        /// </summary>
        /// <param name="sender">the event source</param>
        /// <param name="e">the event args</param>
        private void OnMapMove(object sender, MapMouseEventArgs e)
        {
            if (_selectedFeatureToDrag == null) return;
            if (!IsValid(e.ChangedButton))
                return;

            if (_selectedFeatureToDrag != null)
            {
                // Points are moved whole, while lines and polygons move only the held vertex.
                // Nothing moves if mouse down hit no vertex.
                if (_selectedFeatureToDrag.Geometry is Mivolor.Controls.Geometries.Point ||
                    _selectedFeatureToDrag.Geometry is AbstractGeometryCollection<Mivolor.Controls.Geometries.Point>)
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
                // we should redraw here for resposiveness
                _layer.EmitRequestRepaint();
            }
        }
        
        /// <summary>
        /// Just registered as a map button event handler for MouseUp event.
        /// </summary>
        /// <param name="sender">the event source</param>
        /// <param name="e">the event args</param>
        private void OnMapMouseUp(object sender, MapMouseEventArgs e)
        {
            if (_selectedFeatureToDrag == null || !_isMouseDown) return;
            if (!IsValid(e.ChangedButton))
                return;

            _isMouseDown = false;
            // The event is raised before the highlight is removed and the drag state cleared, so
            // handlers still see the feature drawn in red.
            EditVertexEventArgs eva = new EditVertexEventArgs(_selectedFeatureToDrag);
            if (EditVertexCompleted != null)
            {
                EditVertexCompleted(this,eva);
            }
            // RestoreBorderColor reads _selectedFeatureToDrag, so it has to run before that field
            // is cleared.
            RestoreBorderColor();
            _selectedFeatureToDrag = null;
            _indexOfSelectedVertex = -1;
            // Ending the insert state brings back the left-button-only rule in IsValid.
            _newVertexState = false;
        }

        /// <summary>
        /// Just registered as a map button event handler for MousseDonw event.
        /// </summary>
        /// <param name="sender">the event source</param>
        /// <param name="e">the event args</param>
        private void OnMapMouseDown(object sender, MapMouseEventArgs e)
        {
           if(_selectedFeatureToDrag != null) return;
           if (!IsValid(e.ChangedButton))
                return;

            _isMouseDown = true;
            // find a target feature.
            List<Feature> features = _layer.SelectGeometries(_map.MapMode, e.X, e.Y);
            if (features.Count > 0)
            {
                bool isMoveTarget = false;
                // When several features are hit, the last one in the returned list is edited.
                Feature feature = features[features.Count - 1];

                if ((feature.Geometry is Mivolor.Controls.Geometries.Point ||
                     feature.Geometry is AbstractGeometryCollection<Mivolor.Controls.Geometries.Point>))
                {
                    isMoveTarget = true;
                }
                else
                {
                    if (feature.Geometry is Mivolor.Controls.Geometries.Polygon ||
                        feature.Geometry is AbstractGeometryCollection<Mivolor.Controls.Geometries.Polygon>) 
                    {
                        // A ring stored closed repeats its first vertex at the end. That copy is
                        // removed from the ring itself, so each corner is held once. Otherwise a
                        // hit on the first corner would move index 0 and leave the closing copy
                        // behind.
                        List<Mivolor.Controls.Geometries.Point> vertices = GetPolygon(feature).ExteriorRing.Vertices;
                        if (vertices[0].Equals(vertices[vertices.Count - 1]))
                        {
                            vertices.RemoveAt(vertices.Count - 1);
                        }
                    }

                    _indexOfSelectedVertex = SearchIndexOfVertex(feature, e.Location);
                    isMoveTarget = (_indexOfSelectedVertex >= 0);
                }

                if (isMoveTarget)
                {
                    _selectedFeatureToDrag = feature;
                    HighlightFeatureBorder(feature);
                }

                // The layer is repainted even when the hit feature has no vertex under the cursor
                // and no drag starts.
                _layer.Invalidate();
                // we should redraw here for voted-certain feature.
                _layer.EmitRequestRepaint();
            }

        }


        /// <summary>
        /// Updates the point geometry.
        /// </summary>
        private void UpdatePointGeometry(System.Drawing.Point location)
        {
            // A point is replaced by the point under the cursor. In a point collection only the
            // member nearest the cursor moves there, and the others stay.
            Mivolor.Controls.Geometries.Point pointInPixel = _map.MapMode.TransformFromScreenToPixelPointAndWorldPoint(location);
            AbstractGeometryCollection<Mivolor.Controls.Geometries.Point> points = _selectedFeatureToDrag.Geometry as AbstractGeometryCollection<Mivolor.Controls.Geometries.Point>;
            if (points == null)
            {
                _selectedFeatureToDrag.Geometry = pointInPixel;
                return;
            }
            Mivolor.Controls.Geometries.Point nearest = points.Collection.OrderBy(p => (p.X - pointInPixel.X) * (p.X - pointInPixel.X) + (p.Y - pointInPixel.Y) * (p.Y - pointInPixel.Y)).First();
            nearest.X = pointInPixel.X;
            nearest.Y = pointInPixel.Y;
            nearest.ObliqueX = pointInPixel.ObliqueX;
            nearest.ObliqueY = pointInPixel.ObliqueY;
            points.UpdateBounds();
            points.UpdateCentroid(true, true);
        }

        /// <summary>
        /// Updates the line and polygon geometry.
        /// </summary>
        /// <param name="location">The location to the target vertex in action is moved to.</param>
        private void UpdateLineAndPolygonGeometry(System.Drawing.Point location)
        {
            if (_selectedFeatureToDrag.Geometry is Mivolor.Controls.Geometries.LineString || _selectedFeatureToDrag.Geometry is AbstractGeometryCollection<Mivolor.Controls.Geometries.LineString>)
            {
                Mivolor.Controls.Geometries.LineString lineString = GetLineString(_selectedFeatureToDrag);
                Mivolor.Controls.Geometries.Point pointInPixel =  _map.MapMode.TransformFromScreenToPixelPointAndWorldPoint(location);

                // RemoveAt followed by Insert at the same index replaces the vertex and leaves the
                // count unchanged. A line needs at least 2 vertices and a ring at least 3 before
                // any move happens.
                if(lineString.Vertices.Count > 1)
                {
                    lineString.Vertices.RemoveAt(_indexOfSelectedVertex);
                    lineString.Vertices.Insert(_indexOfSelectedVertex, pointInPixel);
                }
            }
            else if(_selectedFeatureToDrag.Geometry is Mivolor.Controls.Geometries.Polygon || _selectedFeatureToDrag.Geometry is AbstractGeometryCollection<Mivolor.Controls.Geometries.Polygon>)
            {
                Mivolor.Controls.Geometries.Polygon polygon = GetPolygon(_selectedFeatureToDrag);
                Mivolor.Controls.Geometries.Point pointInPixel = _map.MapMode.TransformFromScreenToPixelPointAndWorldPoint(location);

                if(polygon.ExteriorRing.Vertices.Count > 2)
                {
                    polygon.ExteriorRing.Vertices.RemoveAt(_indexOfSelectedVertex);
                    polygon.ExteriorRing.Vertices.Insert(_indexOfSelectedVertex, pointInPixel);
                }
            }
            // The centroid is recomputed on every move so it follows each step of the drag.
            _selectedFeatureToDrag.Geometry.UpdateCentroid(true,true);

        }
        /// <summary>
        /// Restores the original border color of the feature target in action.
        /// </summary>
        private void RestoreBorderColor()
        {
            // Circle is only a default for a layer without symbols. Image symbols are never
            // recoloured, here or in HighlightFeatureBorder.
            SymbolIconType symbol = SymbolIconType.Circle;
            if (_layer.Symbols != null)
            {
                symbol = ((SimpleSymbol)this._layer.Symbols[0]).Type;
            }

            if (_selectedFeatureToDrag.Geometry is Mivolor.Controls.Geometries.Point || _selectedFeatureToDrag.Geometry is AbstractGeometryCollection<Mivolor.Controls.Geometries.Point>)
            {
                if (symbol != SymbolIconType.Image)
                {
                    // With _isStyleChanged set, the feature had its own symbol and only its colour
                    // is put back. Otherwise the symbol was created by the highlight and is
                    // dropped so the layer style applies again.
                    if (_isStyleChanged)
                    {
                        ((SimpleSymbol)_selectedFeatureToDrag.Symbols[0]).Pens[0].Color = this._originalColor;
                    }
                    else
                    {
                        _selectedFeatureToDrag.Symbols = null;
                    }
                }
            }
            else
            {
                // The same rule applies to lines and polygons: restore the feature's own pen
                // colour, or drop the cloned red pen.
                if (_isStyleChanged)
                {
                    _selectedFeatureToDrag.Pens[0].Color = this._originalColor;
                }
                else
                {
                    _selectedFeatureToDrag.Pens = null;
                }
            }
            _layer.Invalidate();
            _layer.EmitRequestRepaint();
            // Reset so the next highlight starts with no saved style. The Cyan value is never read
            // while _isStyleChanged is false.
            _originalColor = System.Drawing.Color.Cyan;
            _isStyleChanged = false;
        }

        /// <summary>
        /// Highlights feature borders when they are selected by EditVertex tool.
        /// </summary>
        private void HighlightFeatureBorder(Feature feature)
        {
            SymbolIconType symbol = SymbolIconType.Circle;
            if (_layer.Symbols != null)
            {
                symbol = ((SimpleSymbol)this._layer.Symbols[0]).Type;
            }

            if (feature.Geometry is Mivolor.Controls.Geometries.Point || feature.Geometry is AbstractGeometryCollection<Mivolor.Controls.Geometries.Point>)
            {
                if (symbol != SymbolIconType.Image)
                {
                    // A feature with its own symbol is recoloured in place and its colour saved.
                    // Otherwise a red copy of the layer's first symbol is attached to this feature
                    // alone.
                    if (_selectedFeatureToDrag.Symbols != null && _selectedFeatureToDrag.Symbols.Count > 0)
                    {
                        this._isStyleChanged = true;
                        this._originalColor = ((SimpleSymbol)_selectedFeatureToDrag.Symbols[0]).Pens[0].Color;
                        ((SimpleSymbol)_selectedFeatureToDrag.Symbols[0]).Pens[0].Color = System.Drawing.Color.Red;
                    }
                    else
                    {
                        List<Symbol> symbols = new List<Symbol>();
                        if (this._layer.Symbols != null && this._layer.Symbols.Count > 0)
                        {
                            SimpleSymbol originalSymbol = (SimpleSymbol)this._layer.Symbols[0];
                            List<System.Drawing.Pen> pens = new List<System.Drawing.Pen>();
                            // The pen is cloned so the red colour does not reach the layer's
                            // shared symbol. When the layer has no symbols, the point stays
                            // unhighlighted.
                            pens.Add( (System.Drawing.Pen)originalSymbol.Pens[0].Clone() );
                            pens[0].Color = System.Drawing.Color.Red;
                            symbols.Add(new SimpleSymbol(originalSymbol.Type, originalSymbol.Size, pens, originalSymbol.Brushes));
                            symbols[0].Scale = originalSymbol.Scale;
                            _selectedFeatureToDrag.Symbols = symbols;
                        }
                    }
                }
            }
            else
            {
                // Assumes the target feature is a line string or a polygon.
                if (_selectedFeatureToDrag.Pens != null && _selectedFeatureToDrag.Pens.Count > 0)
                {
                    this._isStyleChanged = true;
                    this._originalColor = _selectedFeatureToDrag.Pens[0].Color;
                    _selectedFeatureToDrag.Pens[0].Color = System.Drawing.Color.Red;
                }
                else
                {
                    // The feature has no pens of its own, so a red clone of the layer's first line
                    // or polygon pen is attached and the layer pen keeps its colour.
                    List<System.Drawing.Pen> pens = new List<System.Drawing.Pen>();
                    System.Drawing.Pen originalPen = null;
                    if (feature.Geometry is Mivolor.Controls.Geometries.LineString || feature.Geometry is AbstractGeometryCollection<Mivolor.Controls.Geometries.LineString>)
                    {
                        if (_layer.LinePens != null && _layer.LinePens.Count > 0)
                        {
                            originalPen = _layer.LinePens[0];
                        }
                    }
                    else
                    {
                        if (_layer.PolygonPens != null && _layer.PolygonPens.Count > 0)
                        {
                            originalPen = _layer.PolygonPens[0];
                        }
                    }
                    if (originalPen != null)
                    {
                        _originalColor = originalPen.Color;
                        pens.Add( (System.Drawing.Pen)originalPen.Clone() );
                        pens[0].Color = System.Drawing.Color.Red;
                        _selectedFeatureToDrag.Pens = pens;
                    }
                   
                }
            }
        }



        /// <summary>
        /// Checks if the current state allows editing operation.
        /// </summary>
        /// <returns>true if allowed, false otherwise.</returns>
        private bool IsValid(MouseButton button)
        {
            bool allowEdit = true;
            // InvalidDrawingEvent is raised only for a disabled layer. A released tool, a missing
            // map or a read-only layer is refused silently.
            if (!_pressed || _map == null || _layer == null || !_layer.Enabled || !_layer.Editable)
            {
                if (_layer != null && !_layer.Enabled)
                {
                    if (InvalidDrawingEvent != null)
                    {
                        InvalidDrawingEvent(this, new EventArgs());
                    }
                }                    

                allowEdit = false;
            }

            // Except after InsertVertex() method, only the left button on the map will invoke this.
            if (allowEdit && !_newVertexState)
            {  
                if (button != MouseButton.Left)
                {
                    allowEdit = false;
                }
            }
            return allowEdit;
        }


        /// <summary>
        /// Searches a vertex which belongs to the feature nearest to the location.
        /// </summary>
        /// <param name="feature">The feature to be searched.</param>
        /// <param name="location">The location specified in screen coord system.</param>
        /// <returns>The index indicating the vertex in the feature. -1 if it does not exist.</returns>
        private int SearchIndexOfVertex(Feature feature, System.Drawing.Point location)
        {
            int index = -1;
            List<Mivolor.Controls.Geometries.Point> vertices = null;

            if (feature.Geometry is Mivolor.Controls.Geometries.LineString || feature.Geometry is AbstractGeometryCollection<Mivolor.Controls.Geometries.LineString>)
            {
                Mivolor.Controls.Geometries.LineString lineString = GetLineString(feature);
                vertices = lineString.Vertices;
            }
            else if (feature.Geometry is Mivolor.Controls.Geometries.Polygon || feature.Geometry is AbstractGeometryCollection<Mivolor.Controls.Geometries.Polygon>)
            {
                Mivolor.Controls.Geometries.Polygon polygon = GetPolygon(feature);
                vertices = polygon.ExteriorRing.Vertices;
            }

            if (vertices == null) return index;

            // The first vertex in list order whose hit test matches wins, so with overlapping
            // vertices the lower index is chosen.
            foreach (Mivolor.Controls.Geometries.Point vertex in vertices)
            {
                if (GeometryUtils.Intersects(vertex, location.X, location.Y, _map.MapMode))
                {
                    // IndexOf also returns the first equal vertex, so an equal duplicate earlier
                    // in the list takes precedence.
                    index = vertices.IndexOf(vertex);
                    break;
                }
            }
            return index;
        }

        /// <summary>
        /// Searches the last segment in the feature nearest to the location.
        /// </summary>
        /// <param name="feature">The feature to be searched.</param>
        /// <param name="location">The location specified in screen coord system.</param>
        /// <returns>The index on the end of the last segment in the feature. -1 if it does not exist.</returns>
        private int SearchIndexOfEdge(Feature feature, System.Drawing.Point location)
        {
            int index = -1;
            if (feature.Geometry is Mivolor.Controls.Geometries.LineString || feature.Geometry is AbstractGeometryCollection<Mivolor.Controls.Geometries.LineString>)
            {
                Mivolor.Controls.Geometries.LineString lineString = GetLineString(feature);
                index = lineString.FindLastIndexOfLineSegment(_map.MapMode, location.X, location.Y);
            }
            else if (feature.Geometry is Mivolor.Controls.Geometries.Polygon || feature.Geometry is AbstractGeometryCollection<Mivolor.Controls.Geometries.Polygon>)
            {
                Mivolor.Controls.Geometries.Polygon polygon = GetPolygon(feature);
                index = polygon.FindLastIndexOfLineSegment(_map.MapMode, location.X, location.Y);
            }
            return index;
        }

        /// <summary>
        /// gets Polygon from a feature.
        /// </summary>
        /// <param name="feature">A feature which contains a Polygon or AbstractGeometryCollection&lt;Polygon&gt; instance.</param>
        /// <returns>A Polygon from a feature.</returns>
        private Mivolor.Controls.Geometries.Polygon GetPolygon(Feature feature)
        {
            Mivolor.Controls.Geometries.Polygon polygon = null;
            if (feature.Geometry is Mivolor.Controls.Geometries.Polygon)
            {
                polygon = feature.Geometry as Mivolor.Controls.Geometries.Polygon;
            }
            else
            {
                ReadOnlyCollection<Mivolor.Controls.Geometries.Polygon> polygons = (feature.Geometry as AbstractGeometryCollection<Mivolor.Controls.Geometries.Polygon>).Collection;
                // For a multi-polygon only the last member is edited, and the collection must not
                // be empty.
                polygon = polygons[polygons.Count - 1];
            }

            return polygon;
        }

        /// <summary>
        /// gets LineString from a feature.
        /// </summary>
        /// <param name="feature">A feature which contains a LineString or AbstractGeometryCollection&lt;LineString&gt; instance.</param>
        /// <returns>A LineString from a feature.</returns>
        private LineString GetLineString(Feature feature)
        {
            Mivolor.Controls.Geometries.LineString lineString = null;
            if (feature.Geometry is Mivolor.Controls.Geometries.LineString)
            {
                lineString = feature.Geometry as Mivolor.Controls.Geometries.LineString;
            }
            else
            {
                ReadOnlyCollection<Mivolor.Controls.Geometries.LineString> lineStrings = (feature.Geometry as AbstractGeometryCollection<Mivolor.Controls.Geometries.LineString>).Collection;
                // Likewise only the last line string of a collection is edited.
                lineString = lineStrings[lineStrings.Count - 1];
            }

            return lineString;
        }

        /// <summary>
        /// Inserts a vertex on the segment under (x, y) and starts dragging it, as if the mouse had
        /// been pressed on it. The next mouse up ends the drag.
        /// </summary>
        public void InsertVertex(int x, int y)
        {
            MapMode mapMode = this.Map.MapMode;
            int vertexIndex = -1;
            System.Drawing.Point mapPoint = new System.Drawing.Point(x, y);

            List<Feature> features = _layer.SelectGeometries(mapMode, x, y);

            if (features.Count > 0)
            {
                Feature feature = features[features.Count - 1];
                if (feature.Geometry is Mivolor.Controls.Geometries.LineString || feature.Geometry is AbstractGeometryCollection<Mivolor.Controls.Geometries.LineString>)
                {
                    Mivolor.Controls.Geometries.LineString lineString = GetLineString(feature);
                    vertexIndex = lineString.FindLastIndexOfLineSegment(mapMode, x, y);
                    if (vertexIndex >= 0)
                    {
                        // Insert puts the new vertex before the vertex at the returned index and
                        // shifts that vertex and later ones up by one. For example, a returned 3
                        // puts the new vertex at 3 and the old vertex 3 at 4.
                        lineString.Vertices.Insert(vertexIndex, mapMode.TransformFromScreenToPixelPointAndWorldPoint(mapPoint));
                    }
                }
                else if (feature.Geometry is Mivolor.Controls.Geometries.Polygon || feature.Geometry is AbstractGeometryCollection<Mivolor.Controls.Geometries.Polygon>)
                {
                    Mivolor.Controls.Geometries.Polygon polygon = GetPolygon(feature);
                    vertexIndex = polygon.FindLastIndexOfLineSegment(mapMode, x, y);
                    if (vertexIndex >= 0)
                    {
                        polygon.ExteriorRing.Vertices.Insert(vertexIndex, mapMode.TransformFromScreenToPixelPointAndWorldPoint(mapPoint));
                    }
                }

                // These fields mirror what OnMapMouseDown sets. OnMapMove then drags the new
                // vertex, and OnMapMouseUp raises EditVertexCompleted and clears them.
                _newVertexState = true;
                _isMouseDown = true;
                _selectedFeatureToDrag = feature;
                _indexOfSelectedVertex = vertexIndex;
                HighlightFeatureBorder(feature);
                // Moves the vertex at the held index to the insertion point again, which also
                // recomputes the centroid.
                if (vertexIndex >= 0)
                {
                    UpdateLineAndPolygonGeometry(mapPoint);
                }
                _layer.Invalidate();
                _layer.EmitRequestRepaint();
            }
        }

        /// <summary>
        /// Tests if a vertex or an edge of a feature is specified by the location.
        /// </summary>
        /// <param name="x">The location represented by x specifies on which the vertex indicates.</param>
        /// <param name="y">The location represented by y specifies on which the vertex indicates.</param>
        /// <returns>SelectedRegion instance</returns>
        public SelectedRegion GetRegion(int x, int y)
        {
            SelectedRegion region = SelectedRegion.None;
            List<Feature> features = _layer.SelectGeometries(_map.MapMode, x,y);
            if(features.Count > 0)
            {
                Feature feature = features[features.Count - 1];
                System.Drawing.Point point = new System.Drawing.Point(x, y);
                int index = SearchIndexOfVertex(feature, point);
                // Vertices take precedence, and an edge is tested only when no vertex is under the
                // location.
                if (index >= 0)
                {
                    region = SelectedRegion.Vertex;
                }
                else 
                {
                    index = SearchIndexOfEdge(feature, point);
                    if(index >= 0)  region = SelectedRegion.Edge;
                }
            }
            return region;
        }


        public void RemoveVertex(int x, int y)
        {
            List<Feature> features = _layer.SelectGeometries(_map.MapMode, x, y);
            List<Mivolor.Controls.Geometries.Point> vertices = null;

            if (features.Count > 0)
            {
                // This is the least vertex count a line string may keep. A polygon ring needs 3,
                // counted without the closing copy of the first vertex.
                int minVertexCount = 2;
                Feature feature = features[features.Count - 1];

                if (feature.Geometry is Mivolor.Controls.Geometries.LineString || feature.Geometry is AbstractGeometryCollection<Mivolor.Controls.Geometries.LineString>)
                {
                    Mivolor.Controls.Geometries.LineString lineString = GetLineString(feature);
                    vertices = lineString.Vertices;
                }
                else if (feature.Geometry is Mivolor.Controls.Geometries.Polygon || feature.Geometry is AbstractGeometryCollection<Mivolor.Controls.Geometries.Polygon>)
                {
                    Mivolor.Controls.Geometries.Polygon polygon = GetPolygon(feature);
                    vertices = polygon.ExteriorRing.Vertices;
                    minVertexCount = 3;
                    // Dropping the closing copy keeps each corner once, as in OnMapMouseDown, and
                    // stops it from counting toward the minimum.
                    if (vertices[0].Equals(vertices[vertices.Count - 1]))
                    {
                        vertices.RemoveAt(vertices.Count - 1);
                    }
                }
                else
                {
                    return;
                }

                int indexOfSelectedVertex = SearchIndexOfVertex(feature, new System.Drawing.Point(x, y));
                if (indexOfSelectedVertex >= 0)
                {
                    vertices.RemoveAt(indexOfSelectedVertex);
                    // Below the minimum the shape is no longer a line or polygon, so it is
                    // dropped: the edited (last) member of a collection that has others, else the
                    // whole feature. For example, removing one of 3 ring corners leaves 2, which
                    // is under 3.
                    if (vertices.Count < minVertexCount)
                    {
                        vertices.Clear();
                        AbstractGeometryCollection<Mivolor.Controls.Geometries.Polygon> polygons = feature.Geometry as AbstractGeometryCollection<Mivolor.Controls.Geometries.Polygon>;
                        AbstractGeometryCollection<Mivolor.Controls.Geometries.LineString> lineStrings = feature.Geometry as AbstractGeometryCollection<Mivolor.Controls.Geometries.LineString>;
                        if (polygons != null && polygons.Collection.Count > 1)
                            feature.Geometry = new AbstractGeometryCollection<Mivolor.Controls.Geometries.Polygon>(polygons.Collection.Take(polygons.Collection.Count - 1).ToList(), polygons.FID);
                        else if (lineStrings != null && lineStrings.Collection.Count > 1)
                            feature.Geometry = new AbstractGeometryCollection<Mivolor.Controls.Geometries.LineString>(lineStrings.Collection.Take(lineStrings.Collection.Count - 1).ToList(), lineStrings.FID);
                        else
                            // In this case, we decide to remove whole feature. Because its geometry is not reasonable as LineString or Polygon.
                            _layer.DeleteFeature(feature);
                    }
                }
                // Centroid and layer bounds are refreshed even when no vertex was hit.
                feature.Geometry.UpdateCentroid(true, true);
                _layer.UpdateBounds();
                _layer.Invalidate();
                _layer.EmitRequestRepaint();
            }

        }
        /// <summary>
        /// Occur when you edit geometry on VectorLayer which is not valid, like already moved to minimum or maximum bound.
        /// </summary>
        public event InvalidDrawingHandler InvalidDrawingEvent;


        /// <summary>
        /// Raised on mouse up after a drag, with the highlight still applied. The args carry the
        /// edited feature.
        /// </summary>
        public event EditVertexEventHandler EditVertexCompleted;
    }
}

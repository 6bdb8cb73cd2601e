/*
 * Lets the user drag, insert and remove vertices of line and polygon features, and move point
 * features, on a vector layer by handling the map's mouse-down, move and up events. Mouse-down
 * hit-tests the editable feature under the cursor, records which vertex was pressed and recolors
 * the feature red. Each move rewrites that vertex, or the whole point, in place and redraws.
 * Mouse-up raises EditVertexCompleted, may add marker features, restores the color and clears the
 * drag state. InsertVertex enters the same drag state from outside, so the following move and up
 * events finish it, and for multi geometries only the last member is ever edited.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using Fentafen.Mivolor.Geometries;
using Fentafen.Mivolor.Layers.Vector;
using Point = System.Drawing.Point;

namespace Fentafen.Mivolor.Controls
{
    /// <summary>
    /// This tools provides an easy way to add, edit and remove vertices of 
    /// LineString, MultiLinestring features, polygon and multipolygon feattures
    /// directly on the map control. The added vertix is treated as a new
    /// vertix until mouse up action is taken.
    /// </summary>
    public class EditVertexTalvozoMapButton : IMapButton
    {

        #region fields

        /// <summary>
        /// Event that occurs when the layer has an invalid drawing operation.
        /// </summary>
        public event InvalidDrawingHandler InvalidDrawingEvent;
        /// <summary>
        /// Event that occurs when the Edit Vertex operation is completed.
        /// </summary>
        public event EditVertexEventHandler EditVertexCompleted;
        private bool _pressed; // indicates the state of this tool
        /// <summary>
        /// Map whose three mouse events drive the tool; vertex hit tests and pixel-to-map
        /// conversions receive it.
        /// </summary>
        private Map _map;
        
        /// <summary>
        /// Layer that is hit-tested, edited and redrawn; while null, IsValid rejects every event
        /// and MapCursor shows Cursors.No.
        /// </summary>
        private VectorLayer _layer;
        /// <summary>
        /// True from an accepted mouse-down (even one that hits nothing) or from InsertVertex until
        /// the matching mouse-up; a mouse-up is handled only while this is true and a feature is
        /// selected.
        /// </summary>
        private bool _isMouseDown;
        /// <summary>
        /// Feature being dragged; set by a successful hit or by InsertVertex and cleared on
        /// mouse-up, and while set, further presses are ignored and moves edit this feature.
        /// </summary>
        private Feature _selectedFeatureToDrag = null;
        /// <summary>
        /// True when highlighting recolored a pen or symbol the feature already owned, so restoring
        /// writes _originalColor back; false means any red pen or symbol was a temporary copy that
        /// restoring removes by setting it to null.
        /// </summary>
        private bool _isStyleChanged;
        /// <summary>
        /// Color of the first pen saved before it turned red, read back on restore.
        /// </summary>
        private System.Drawing.Color _originalColor;
        /// <summary>
        /// Position in the vertex list of the edited line or polygon ring (the last member for
        /// multi geometries), or -1 when none; each move replaces the vertex at this position.
        /// </summary>
        private int _indexOfSelectedVertex = -1;
        /// <summary>
        /// Set by InsertVertex so that IsValid accepts any mouse button for the rest of that drag;
        /// cleared on mouse-up.
        /// </summary>
        private bool _newVertexState = false;
        #endregion

        /// <summary>
        /// Constructor
        /// </summary>
        public EditVertexTalvozoMapButton(Map map)
        {
            this._map = map;
            // These subscriptions stay active until UnregisterMap removes the same three handlers.
            this._map.MapMouseDown += this.OnMapMouseDown;
            this._map.MapMouseUp += this.OnMapMouseUp;
            this._map.MapMove += this.OnMapMove;
        }

        #region properties

        /// <summary>
        /// Associated map control object
        /// </summary>
        public Map Map
        {
            get { return this._map; }
        }

        /// <summary>
        /// An associated vector layer object 
        /// that is used to carry out the selection
        /// </summary>
        public VectorLayer VectorLayer
        {
            get { return this._layer; }
            set
            {
                this.InvalidateCurrentOperation();
                this._layer = value;
            }
        }

        /// <summary>
        /// Frees associated events registered with the map and this tool.
        /// </summary>
        public override void UnregisterMap()
        {
            this._map.MapMouseDown -= this.OnMapMouseDown;
            this._map.MapMouseUp -= this.OnMapMouseUp;
            this._map.MapMove -= this.OnMapMove;
        }

        /// <summary>
        /// Indicates whether this tool is selected or not.
        /// </summary>
        public override bool Pressed
        {
            get { return this._pressed; }
            set
            {
                this._pressed = value;
                if (this._pressed == false)
                {   //reset current operation
                    this.InvalidateCurrentOperation();
                }
                // Raised on every assignment, including one that does not change the value.
                this.OnPressedChanged(new EventArgs());
            }
        }

        public override Cursor MapCursor
        {
            get
            {
                // Only the map, the layer and the layer's Enabled flag decide the cursor; Pressed
                // and Editable are not consulted here as they are in IsValid.
                if (this._map != null && this._layer != null && this._layer.Enabled == true)
                {
                    return Cursors.Cross;
                }
                return Cursors.No;
            }
        }
        #endregion

        /// <summary>
        /// Resets current operation.
        /// </summary>
        public override void InvalidateCurrentOperation()
        {
            if (this._map == null)
            {   // nothing to do here
                return;
            }
        }

        private void OnMapMove(object sender, MapMouseEventArgs e)
        {
            if (this._selectedFeatureToDrag == null)
            {   // nothing to do here
                return;
            }
            // Moves go through the same checks as clicks, so a non-left button is rejected unless
            // the drag began in InsertVertex.
            if (this.IsValid(e.ChangedButton) == false)
            {
                return;
            }

            if (this._selectedFeatureToDrag != null)
            { 
                

                // Point features are replaced whole by the converted cursor position, whatever
                // vertex index was recorded.
                if (_selectedFeatureToDrag.Geometry is Geometries.Point || _selectedFeatureToDrag.Geometry is MultiPoint)
                {
                    this.UpdatePointGeometry(e.Location);
                }
                else if (_indexOfSelectedVertex >= 0)
                {
                    // Lines and polygons need a recorded vertex; with an index of -1 the geometry
                    // stays as it is, but the layer still redraws below.
                    UpdateLineAndPolygonGeometry(e.Location);
                }
                this._layer.Draw(); // update graphics
            }
        }

        private void OnMapMouseUp(object sender, MapMouseEventArgs e)
        {
          
            // Releases that do not end a drag started on mouse-down or by InsertVertex are
            // ignored.
            if (this._selectedFeatureToDrag == null ||
                this._isMouseDown == false)
            {   
                return;
            }
            
            if (this.IsValid(e.ChangedButton) == false)
            {   
                return;
            }

            // Cleared only after validation, so a rejected release (wrong button, tool unpressed)
            // leaves the drag active and the next accepted release ends it.
            this._isMouseDown = false;

          EditVertexEventArgs arg = new EditVertexEventArgs(this._selectedFeatureToDrag);
          // Everything in this block, markers included, runs only when EditVertexCompleted has a
          // handler; without one the drag still ends below with the color restored.
          if (this.EditVertexCompleted != null)
          {
              
              // Handlers run before the red highlight is restored, so they see the feature with
              // its final vertices but still highlighted.
              EditVertexCompleted(this, arg);
              // Called before new markers are added, so the markers below take the place of any
              // from an earlier edit.
              this._layer.DeleteNonEditableFeatures();


              // The markers go on vertices 0 and 1, the first two points of the line.
              if (_selectedFeatureToDrag.Geometry is Geometries.LineString)
              {
                  List<Geometries.Point> points = ((Geometries.LineString) _selectedFeatureToDrag.Geometry).Vertices;

                  // All markers of one edit share these pen, brush and symbol lists; the brush
                  // list stays empty, and each marker is an 8 by 8 circle with a pen of color (0,
                  // 170, 170) and width 2.
                  List<System.Drawing.Pen> pens = new List<Pen>();
                  List<System.Drawing.Brush> brushes = new List<Brush>();
                  List<Symbol> symbols = new List<Symbol>();

                  Pen pen = new Pen(new SolidBrush(Color.FromArgb(0, 170, 170)), 2);
                  pen.MiterLimit = 1.0f;
                  pens.Add(pen);

                  SimpleSymbol sBegin = new SimpleSymbol(SymbolIconType.Circle, new Size(8, 8), pens, brushes);
                  symbols.Add(sBegin);

                  Feature fBegin = new Feature(points[0], pens, brushes, symbols, new TextStyle());
                  // OnMapMouseDown filters on this NonEditable attribute, so a marker is skipped
                  // when a feature to drag is chosen.
                  fBegin.Attributes.SetAttributte("NonEditable", 1, "1");
                  this._layer.AddFeature(fBegin);

                  Feature fEnd = new Feature(points[1], pens, brushes, symbols, new TextStyle());  
                  fEnd.Attributes.SetAttributte("NonEditable", 1, "1");
                  this._layer.AddFeature(fEnd);

              }

              // Only a plain Polygon gets markers, on up to its first four ring vertices.
              if (_selectedFeatureToDrag.Geometry is Geometries.Polygon)
              {
                  // Indexes 0 to 2 need at least three ring vertices; the closing copy was removed
                  // on mouse-down, so a triangle holds exactly three and gets three markers.
                  List<Geometries.Point> points = ((Geometries.Polygon) _selectedFeatureToDrag.Geometry).ExteriorRing.Vertices;

                  List<System.Drawing.Pen> pens = new List<Pen>();
                  List<System.Drawing.Brush> brushes = new List<Brush>();
                  List<Symbol> symbols = new List<Symbol>();

                  Pen pen = new Pen(new SolidBrush(Color.FromArgb(0, 170, 170)), 2);
                  pen.MiterLimit = 1.0f;
                  pens.Add(pen);

                  SimpleSymbol sBegin = new SimpleSymbol(SymbolIconType.Circle, new Size(8, 8), pens, brushes);
                  symbols.Add(sBegin);

                  Feature fBegin = new Feature(points[0], pens, brushes, symbols, new TextStyle());
                  fBegin.Attributes.SetAttributte("NonEditable", 1, "1");
                  this._layer.AddFeature(fBegin);

                  Feature fSecond = new Feature(points[1], pens, brushes, symbols, new TextStyle());
                  fSecond.Attributes.SetAttributte("NonEditable", 1, "1");
                  this._layer.AddFeature(fSecond);
                 
                  Feature fThird = new Feature(points[2], pens, brushes, symbols, new TextStyle());
                  fThird.Attributes.SetAttributte("NonEditable", 1, "1");
                  this._layer.AddFeature(fThird);

                  // A rectangle's open ring of four corners gets a fourth marker; larger rings
                  // still get only four.
                  if (points.Count > 3)
                  {
                      Feature fFourth = new Feature(points[3], pens, brushes, symbols, new TextStyle());
                      fFourth.Attributes.SetAttributte("NonEditable", 1, "1");
                      this._layer.AddFeature(fFourth);
                  }
                  
              }
          }
            
            
            // Must run before the feature reference is cleared, because RestoreBorderColor reads
            // _selectedFeatureToDrag.
            this.RestoreBorderColor();
            this._selectedFeatureToDrag = null;
            this._indexOfSelectedVertex = -1;
            this._newVertexState = false;

        }

        private void OnMapMouseDown(object sender, MapMouseEventArgs e)
        {
            // A drag already in progress, such as one started by InsertVertex, swallows further
            // presses until mouse-up.
            if (this._selectedFeatureToDrag!=null)
            {
                return;
            }
            if (this.IsValid(e.ChangedButton) == false)
            {
                return;
            }
            // Set before the hit test, so a press on an empty part of the map still marks the
            // mouse as down.
            this._isMouseDown = true;
            List<Feature> featurelist = this._layer.SelectGeometries(e.X, e.Y);
            List<Feature> tempFeatureList = new List<Feature>();
            // Features with a non-empty NonEditable attribute, such as the markers added on
            // mouse-up, cannot be picked.
            foreach (Feature feature in featurelist)
            {
                if (feature.Attributes.GetAttribute("NonEditable") == null || feature.Attributes.GetAttribute("NonEditable") == String.Empty)
                {
                    tempFeatureList.Add(feature);
                }
            }
            featurelist = tempFeatureList;
            if (featurelist.Count > 0)
            {
                bool result = false;
                // The last feature returned by SelectGeometries is the one edited; InsertVertex,
                // GetRegion and RemoveVertex make the same choice.
                Feature feature = featurelist[featurelist.Count - 1];

                if (feature.Geometry is Geometries.Point || feature.Geometry is MultiPoint)
                {
                    result = false;
                }
                else
                {
                    // For polygons the ring is opened first: when the first and last vertices are
                    // equal, the closing copy is removed from the ring's own list, so hit tests
                    // and moves see each corner once. A closed square stored as 5 vertices becomes
                    // 4.
                    if (feature.Geometry is Polygon || feature.Geometry is MultiPolygon)
                    {
                        List<Geometries.Point> polygonVertices = GetPolygon(feature).ExteriorRing.Vertices;
                        if (polygonVertices[0].Equals(polygonVertices[polygonVertices.Count-1]))
                        {
                            polygonVertices.RemoveAt(polygonVertices.Count - 1);
                        }
                    }
                    this._indexOfSelectedVertex = this.SearchIndexOfVertex(feature, e.Location);
                    // True only when the press lands on a vertex; a press on a line's interior
                    // selects nothing.
                    result = (this._indexOfSelectedVertex >= 0);
                }
                if (result)
                {
                    // Must be stored before HighlightFeatureBorder, which recolors
                    // _selectedFeatureToDrag and not only its argument.
                    this._selectedFeatureToDrag = feature;
                    this.HighlightFeatureBorder(feature);
                    // Markers are deleted as a drag starts, so none show while the shape moves.
                    this._layer.DeleteNonEditableFeatures();
                }
                else if (feature.Geometry is Geometries.Point)
                {
                    // Only a plain Point is dragged from here; a MultiPoint hit falls through with
                    // nothing selected.
                    this._indexOfSelectedVertex = this.SearchIndexOfVertex(feature, e.Location);
                    this._selectedFeatureToDrag = feature;
                    this.HighlightFeatureBorder(feature);
                    this._layer.DeleteNonEditableFeatures();
                }
                // Redraws whenever any editable feature was hit, even if nothing was selected.
                this._layer.Draw();//update graphics
            }
        }

        private void UpdatePointGeometry(Point location)
        {
            // The cursor's pixel position is converted to a map point, which becomes the feature's
            // whole new geometry.
            IGeometry dummyPointGeometry = location.TransformPoint(this._map, null);
            this._selectedFeatureToDrag.Geometry = dummyPointGeometry;
        }

        private void UpdateLineAndPolygonGeometry(Point location)
        {
            if (_selectedFeatureToDrag.Geometry is Geometries.LineString || _selectedFeatureToDrag.Geometry is MultiLineString)
            {
                Geometries.LineString lineString = GetLineString(this._selectedFeatureToDrag);
                Geometries.Point pt = location.TransformPoint(this._map, lineString.Vertices[lineString.Vertices.Count - 1]);
                // A line needs more than one vertex and a ring more than two before a vertex is
                // moved; smaller shapes are left as they are.
                if (lineString.Vertices.Count > 1)
                {
                    // Removing and inserting at the same index replaces one vertex and keeps the
                    // count: A, B, C with index 1 becomes A, P, C.
                    lineString.Vertices.RemoveAt(this._indexOfSelectedVertex);
                    lineString.Vertices.Insert(this._indexOfSelectedVertex, pt);
                }
            }
            else if (_selectedFeatureToDrag.Geometry is Geometries.Polygon || _selectedFeatureToDrag.Geometry is MultiPolygon)
            {
                Geometries.Polygon polygon = GetPolygon(this._selectedFeatureToDrag);
                Geometries.Point point = location.TransformPoint(this._map, polygon.ExteriorRing.Vertices[polygon.ExteriorRing.Vertices.Count - 1]);
                if (polygon.ExteriorRing.Vertices.Count > 2)
                {
                    polygon.ExteriorRing.Vertices.RemoveAt(this._indexOfSelectedVertex);
                    polygon.ExteriorRing.Vertices.Insert(this._indexOfSelectedVertex, point);
                } 
            }
        }

        private void RestoreBorderColor()
        {
            // The layer's first symbol decides the point case; points with image symbols were not
            // recolored by HighlightFeatureBorder, so they are skipped here too. With no layer
            // symbols the type stays Circle.
            SymbolIconType symbolType = SymbolIconType.Circle;
            if (this._layer.Symbols != null)
            {
                symbolType = (this._layer.Symbols[0] as SimpleSymbol).Type;
            }
            if (this._selectedFeatureToDrag.Geometry is Geometries.Point ||
                this._selectedFeatureToDrag.Geometry is MultiPoint)
            {
                if (symbolType != SymbolIconType.Image)
                {
                    if (this._isStyleChanged)
                    {   
                        (this._selectedFeatureToDrag.Symbols[0] as SimpleSymbol).Pens[0].Color = this._originalColor;
                    }
                    else
                    {
                        // Null drops the temporary red symbol list that highlighting attached to
                        // the feature.
                        this._selectedFeatureToDrag.Symbols = null;
                    }
                }
            }
            else
            {
                if (this._isStyleChanged)
                {   
                    this._selectedFeatureToDrag.Pens[0].Color = this._originalColor;
                }
                else
                {   
                    // Null drops the temporary red pen list that highlighting attached to the
                    // feature.
                    this._selectedFeatureToDrag.Pens = null;
                }
            }
            this._layer.Draw();
            // _originalColor is read only when _isStyleChanged is true, and each path that sets
            // that flag stores a fresh color first, so this value is only a reset.
            this._originalColor = Color.Cyan;
            this._isStyleChanged = false;
        }

        private void HighlightFeatureBorder(Feature feature)
        {
            SymbolIconType symbolType = SymbolIconType.Circle;
            if (this._layer.Symbols != null)
            {
                symbolType = (this._layer.Symbols[0] as SimpleSymbol).Type;
            }
            if (feature.Geometry is Geometries.Point || 
                feature.Geometry is MultiPoint)
            {
                if (symbolType != SymbolIconType.Image)
                {
                    // A point that owns symbols has the first pen of its first symbol turned red
                    // in place, after its color is saved.
                    if (this._selectedFeatureToDrag.Symbols != null &&
                        this._selectedFeatureToDrag.Symbols.Count > 0)
                    {
                        this._isStyleChanged = true;
                        this._originalColor = (this._selectedFeatureToDrag.Symbols[0] as SimpleSymbol).Pens[0].Color;
                        (this._selectedFeatureToDrag.Symbols[0] as SimpleSymbol).Pens[0].Color = Color.Red;
                    }
                    else
                    {
                        // Otherwise the feature gets its own copy of the layer's first symbol with
                        // a cloned red pen, leaving the layer's pen untouched; _isStyleChanged
                        // stays false, so RestoreBorderColor later removes the copy.
                        List<Symbol> tempSymbols = new List<Symbol>();
                        if (this._layer.Symbols != null &&
                            this._layer.Symbols.Count > 0)
                        {
                            SimpleSymbol tempSymbol = (SimpleSymbol)this._layer.Symbols[0];
                            List<Pen> tempPens = new List<Pen>();
                            tempPens.Add((Pen)tempSymbol.Pens[0].Clone());
                            tempPens[0].Color = Color.Red;
                            tempSymbols.Add(new SimpleSymbol(tempSymbol.Type, tempSymbol.Size, tempPens, tempSymbol.Brushes));
                            tempSymbols[0].Scale = tempSymbol.Scale;
                            this._selectedFeatureToDrag.Symbols = tempSymbols;
                        }
                    }
                }
            }
            else
            {
                // A line or polygon that owns pens has its first pen turned red in place, after
                // its color is saved.
                if (this._selectedFeatureToDrag.Pens != null &&
                    this._selectedFeatureToDrag.Pens.Count > 0)
                {
                    this._isStyleChanged = true;
                    this._originalColor = this._selectedFeatureToDrag.Pens[0].Color;
                    this._selectedFeatureToDrag.Pens[0].Color = Color.Red;
                }
                else
                {
                    // With no own pens, the layer's first line pen (for lines) or polygon pen (for
                    // anything else) is cloned, turned red and attached; if the layer has no such
                    // pen, the feature stays unchanged.
                    List<Pen> tempPen = new List<Pen>();
                    Pen defualtPen = null;
                    if (feature.Geometry is LineString || feature.Geometry is MultiLineString)
                    {
                        if (this._layer.LinePens != null && this._layer.LinePens.Count > 0)
                        {
                            defualtPen = this._layer.LinePens[0];
                        }
                    }
                    else
                    {
                        if (this._layer.PolygonPens != null && this._layer.PolygonPens.Count > 0)
                        {
                            defualtPen = this._layer.PolygonPens[0];
                        }
                    }
                    if (defualtPen != null)
                    {
                        // Saved but not read on restore, because _isStyleChanged stays false and
                        // the cloned pen is simply dropped.
                        this._originalColor = defualtPen.Color;
                        tempPen.Add((Pen)defualtPen.Clone());
                        tempPen[0].Color = Color.Red;
                        this._selectedFeatureToDrag.Pens = tempPen;
                    }
                }
            }
        }

        private bool IsValid(MouseButton button)
        {
            bool result = true;
            // Rejects every event while the tool is unpressed or the map or layer is missing, or
            // the layer is disabled or not editable.
            if (this._pressed == false || this._map == null || this._layer == null ||
                this._layer.Enabled == false || this._layer.Editable == false)
            {
                // InvalidDrawingEvent is raised only for a disabled layer, once for each event
                // that reaches this check.
                if (this._layer != null && this._layer.Enabled == false)
                {
                    if (this.InvalidDrawingEvent != null)
                    {
                        this.InvalidDrawingEvent(this, new EventArgs());

                    }

                }
                result = false;
            }
            // Only the left button is accepted, except while a vertex added by InsertVertex is
            // being dragged.
            if (result && this._newVertexState == false && button != MouseButton.Left)
            {
                result = false;
            }
            return result;
        }

        private int SearchIndexOfVertex(Feature feature, Point location)
        {
            int result;
            try 
            {
                result = -1;
                List<Geometries.Point> vertices = null;
                // Only line and polygon geometries fill the vertex list; for any other type it
                // stays null, and the loop below throws into the catch.
                if (feature.Geometry is Geometries.LineString ||
                    feature.Geometry is MultiLineString)
                {
                    Geometries.LineString lineString = GetLineString(feature);
                    vertices = lineString.Vertices;
                }
                else if (feature.Geometry is Polygon ||
                         feature.Geometry is MultiPolygon)
                {
                    Geometries.Polygon polygon = GetPolygon(feature);
                    vertices = polygon.ExteriorRing.Vertices;
                    
                }
                // The first vertex whose ContainsPoint test covers the pixel wins; IndexOf then
                // returns the first equal vertex, so of two identical vertices the earlier index
                // is reported.
                foreach (Geometries.Point vertice in vertices)
                {
                    if (vertice.ContainsPoint(this._map, location.X, location.Y))
                    {   
                        result = vertices.IndexOf(vertice);
                        break;
                    }
                }
            }
            catch (Exception ex) 
            {
                // Any exception is logged and reported as index 0, not -1, so callers treat it as
                // a hit on the first vertex.
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, ex.ToString());
                return 0;
            }
            return result;
        }


        private int SearchIndexOfEdge(Feature feature, Point location)
        {
            // Segment lookup is left to the geometry; any type other than line or polygon yields
            // -1.
            int result = -1;

            if (feature.Geometry is Geometries.LineString ||
                    feature.Geometry is MultiLineString)
            {
                Geometries.LineString lineString = GetLineString(feature);
                result = lineString.FindLastIndexOfLineSegment(this._map, location.X, location.Y);
            }
            else if (feature.Geometry is Polygon ||
                     feature.Geometry is MultiPolygon)
            {
                Geometries.Polygon polygon = GetPolygon(feature);
                result = polygon.FindLastIndexOfLineSegment(this._map, location.X, location.Y);
            }

            return result;            
        }

        private Geometries.Polygon GetPolygon(Feature feature)
        {
            Geometries.Polygon result = null;
            if (feature.Geometry is Geometries.Polygon)
            {
                result = feature.Geometry as Geometries.Polygon;
            }
            else
            {
                // For a MultiPolygon only the last member is returned, which is why every edit
                // here touches that member alone.
                List<Geometries.Polygon> polygons = (feature.Geometry as Geometries.MultiPolygon).Polygons;
                result = polygons[polygons.Count-1];
            }
            return result;
        }

        private Geometries.LineString GetLineString(Feature feature)
        {
            Geometries.LineString result = null;
            if (feature.Geometry is Geometries.LineString)
            {
                result = feature.Geometry as Geometries.LineString;
            }
            else
            {
                // For a MultiLineString only the last member line is returned.
                List<Geometries.LineString> lineStrings = (feature.Geometry as Geometries.MultiLineString).LineStrings;
                result = lineStrings[lineStrings.Count-1];
            }
            return result;
        }


        /// <summary>
        /// Inserts a new vertex at the specified location on the edge of 
        /// the topmost LineString or Polygon feature and starts dragging it.
        /// </summary>
        /// <param name="x">The x coordinate of the location</param>
        /// <param name="y">The y coordinate of the location</param>
        public void InsertVertex(int x, int y)
        {
            int index = -1;
            Point mouselocation = new Point(x, y);
            Geometries.Point vertex = null;
            System.Collections.Generic.List<Feature> features =
                this._layer.SelectGeometries(x, y);
            if (features.Count > 0)
            {
                Feature feature = features[features.Count - 1];
                if (feature.Geometry is Geometries.LineString ||
                    feature.Geometry is MultiLineString)
                {
                    Geometries.LineString lineString = GetLineString(feature);
                    // Insert at an index shifts that vertex and every later one up by one: A, B, C
                    // with index 2 becomes A, B, V, C, and V is then dragged at index 2.
                    index = lineString.FindLastIndexOfLineSegment(this._map, x, y);
                    if (index >= 0)
                    {
                        vertex = mouselocation.TransformPoint(this._map, null);
                        lineString.Vertices.Insert(index, vertex);
                    }
                }
                else if (feature.Geometry is Polygon ||
                         feature.Geometry is MultiPolygon)
                {
                    Geometries.Polygon polygon = GetPolygon(feature);
                    index = polygon.FindLastIndexOfLineSegment(this._map, x, y);
                    if (index >= 0)
                    {
                        vertex = mouselocation.TransformPoint(this._map, null);
                        polygon.ExteriorRing.Vertices.Insert(index, vertex);
                    }
                }
                // The drag state is set as mouse-down would set it, plus _newVertexState, and this
                // happens even when no segment was found and index stays -1.
                this._newVertexState = true;
                this._isMouseDown = true;
                this._selectedFeatureToDrag = feature;
                this._indexOfSelectedVertex = index;
                this.HighlightFeatureBorder(feature);
                if (index >= 0)
                {
                    // Sends the new vertex through the same replace-at-index path that later moves
                    // use.
                    this.UpdateLineAndPolygonGeometry(mouselocation);
                }
                this._layer.Draw();
            }
        }

        public SelectedRegion GetRegion(int x, int y)
        {
            SelectedRegion result = SelectedRegion.None;
            Feature feature;
            int verticeIndex;
            System.Collections.Generic.List<Feature> features =
                this._layer.SelectGeometries(x, y);

            if (features.Count > 0)
            {
                feature = features[features.Count - 1];
                Point location = new Point(x, y);
                // Vertices are tested before edges, so a pixel that would match both reports
                // Vertex; None is returned when nothing is hit or neither test matches.
                verticeIndex = this.SearchIndexOfVertex(feature, location);
                if (verticeIndex >= 0)
                {
                    result = SelectedRegion.Vertex;
                }
                else
                {
                    verticeIndex = this.SearchIndexOfEdge(feature, location);
                    if (verticeIndex >= 0)
                    {
                        result = SelectedRegion.Edge;
                    }
                }
            }
            return result;
        }

        public void RemoveVertex(int x, int y)
        {
            System.Collections.Generic.List<Feature> features =
                this._layer.SelectGeometries(x, y);
            List<Geometries.Point> vertices = null;
            if (features.Count > 0)
            {
                // Minimum vertex count after a removal: 2 for a line, and 3 for a polygon ring,
                // set below.
                int vCount = 2;
                Feature feature = features[features.Count - 1];
                if (feature.Geometry is Geometries.LineString ||
                     feature.Geometry is MultiLineString)
                {
                    Geometries.LineString lineString = GetLineString(feature);
                    vertices = lineString.Vertices;
                }
                else if (feature.Geometry is Polygon ||
                         feature.Geometry is MultiPolygon)
                {
                    Geometries.Polygon polygon = GetPolygon(feature);
                    vertices = polygon.ExteriorRing.Vertices;
                    vCount = 3;
                    // The closing copy is removed first so the count covers distinct corners only.
                    // A closed triangle stores 4 vertices, keeps 3, and losing one leaves 2, so
                    // the polygon is deleted.
                    if (vertices[0].Equals(vertices[vertices.Count - 1]))
                    {
                        vertices.RemoveAt(vertices.Count - 1);
                    }
                }
                else
                {
                    // Geometries other than lines and polygons return early, with no bounds update
                    // or redraw.
                    return;
                }

                int index = this.SearchIndexOfVertex(feature, new Point(x, y));
                if (index >= 0)
                {
                    vertices.RemoveAt(index); // remove selected vertice
                    // A line of 2 vertices drops to 1, below 2, so its list is cleared and the
                    // member or feature removed.
                    if (vertices.Count < vCount)
                    {   // remove the edited (last) member of a multi geometry that has others, else the feature
                        vertices.Clear();
                        MultiPolygon multiPolygon = feature.Geometry as MultiPolygon;
                        MultiLineString multiLineString = feature.Geometry as MultiLineString;
                        // GetRange(0, Count - 1) copies every member but the last, the one just
                        // emptied: a MultiPolygon of 3 keeps members 0 and 1.
                        if (multiPolygon != null && multiPolygon.Polygons.Count > 1)
                            multiPolygon.Polygons = multiPolygon.Polygons.GetRange(0, multiPolygon.Polygons.Count - 1);
                        else if (multiLineString != null && multiLineString.LineStrings.Count > 1)
                            multiLineString.LineStrings = multiLineString.LineStrings.GetRange(0, multiLineString.LineStrings.Count - 1);
                        else
                            this._layer.DeleteFeature(feature);
                    }
                }
                // Bounds are recomputed and the layer redrawn even when no vertex was hit, because
                // a polygon's closing copy may already have been removed above.
                this._layer.UpdateBounds();
                this._layer.Draw();
            }
        }
    }
}

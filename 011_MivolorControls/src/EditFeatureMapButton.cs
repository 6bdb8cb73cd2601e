/*
 * Lets the user drag a vector feature across the map with the left mouse button while this button
 * is pressed and its layer is enabled and editable. The constructor hooks the map's mouse-down,
 * move and up events, and UnregisterMap unhooks them. Mouse-down picks a feature under the cursor,
 * stores it with the cursor position and turns its border red. Each move shifts its vertices by
 * the world distance since the last position and refreshes bounds and centroids. Mouse-up raises
 * EditFeatureCompleted, restores the border and drops the selection; the selected feature, last
 * cursor position and saved color are state shared by these handlers.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using Mivolor.Controls.Geometries;
using Point = Mivolor.Controls.Geometries.Point;

namespace Mivolor.Controls
{
    public class EditFeatureMapButton : IMapButton
    {
        private bool _pressed = false;
        private Map _map;
        private VectorLayer _layer;

        /// <summary>
        /// Screen position of the cursor at the previous mouse-down or move; each move shifts the
        /// geometry by the world distance between it and the new position, then overwrites it.
        /// </summary>
        private System.Drawing.Point _lastMouseLocation = new System.Drawing.Point();
        /// <summary>
        /// Set by any accepted left press, even one that hits no feature, and cleared on mouse-up;
        /// mouse-up acts only while it is set.
        /// </summary>
        private bool _isMouseDown;
        /// <summary>
        /// Feature being dragged, set on mouse-down and cleared on mouse-up; while it is null, move
        /// and up events are ignored.
        /// </summary>
        private Feature _selectedFeatureToDrag;
        /// <summary>
        /// True when highlighting recolored a pen the feature already had, so restoring puts the
        /// saved color back instead of discarding the pens or symbols added for the highlight.
        /// </summary>
        private bool _isStyleChanged;
        /// <summary>
        /// Color the highlighted pen had before it was turned red; reset to cyan after each
        /// restore.
        /// </summary>
        private Color _originalColor;

        /// <summary>
        /// Subscribes to the map at once, so the instance stays attached until UnregisterMap
        /// removes the same three handlers.
        /// </summary>
        public EditFeatureMapButton(Map map)
        {
            _map = map;
            _map.MapMouseDown += OnMapMouseDown;
            _map.MapMouseUp += OnMapMouseUp;
            _map.MapMove += OnMapMove;
        }

        public Map Map
        {
            get { return _map; }
        }

        /// <summary>
        /// Get or set the layer
        /// </summary>
        public VectorLayer VectorLayer
        {
            get { return _layer; }
            set
            {
                InvalidateCurrentOperation();
                _layer = value;
            }
        }

        public override void UnregisterMap()
        {
            _map.MapMouseDown -= OnMapMouseDown;
            _map.MapMouseUp -= OnMapMouseUp;
            _map.MapMove -= OnMapMove;
        }

        public override bool Pressed
        {
            get { return _pressed; }
            set
            {
                _pressed = value;
                // OnPressedChanged is called on every assignment, even when the value did not
                // change.
                if (!_pressed)
                {
                    InvalidateCurrentOperation();
                }

                OnPressedChanged(new EventArgs());
            }
        }

        public override Cursor MapCursor
        {
            get
            {
                // The cross cursor shows whenever a layer is set and enabled; Editable is not
                // checked here, although IsValid requires it.
                if (_map != null && _layer != null && _layer.Enabled)
                {
                    return Cursors.Cross;
                }
                else
                {
                    return Cursors.No;
                }
            }
        }

        public override void InvalidateCurrentOperation()
        {
        }

        private void OnMapMove(object sender, MapMouseEventArgs e)
        {
            // Moves count only during a drag; IsValid also makes moves ignored once this button is
            // no longer pressed or the layer is disabled or not editable.
            if (_selectedFeatureToDrag == null)
            {
                return;
            }
            if (!IsValid(e.ChangedButton))
            {
                return;
            }

            // Dispatch by geometry kind; a single geometry and a collection of the same kind share
            // one update method, which branches on the collection case itself.
            if (_selectedFeatureToDrag.Geometry is Point || _selectedFeatureToDrag.Geometry is AbstractGeometryCollection<Point>)
            {
                UpdatePointGeometry(e.Location);
            }
            else if (_selectedFeatureToDrag.Geometry is LineString || _selectedFeatureToDrag.Geometry is AbstractGeometryCollection<LineString>)
            {
                UpdateLineStringGeometry(e.Location);
            }
            else if (_selectedFeatureToDrag.Geometry is Polygon || _selectedFeatureToDrag.Geometry is AbstractGeometryCollection<Polygon>)
            {
                UpdatePolygonGeometry(e.Location);
            }

            _layer.EmitRequestRepaint();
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

            // Subscribers get the feature at its final position but still red, because the event
            // is raised before the border is restored.
            var args = new EditFeatureEventArgs(_selectedFeatureToDrag);
            if (EditFeatureCompleted != null)
            {
                EditFeatureCompleted(this, args);
            }
            _isMouseDown = false;
            // RestoreBorderColor reads the selected feature, so it has to run before the selection
            // is cleared.
            RestoreBorderColor();
            _selectedFeatureToDrag = null;
        }

        private void OnMapMouseDown(object sender, MapMouseEventArgs e)
        {
            if (!IsValid(e.ChangedButton))
            {
                return;
            }
            // Set before the hit test, so a press on empty map space also marks the mouse as down.
            _isMouseDown = true;
            // The layer's hit test uses the map mode and screen coordinates; when several features
            // are hit, only the last one in the returned list is taken.
            var features = _layer.SelectGeometries(_map.MapMode, e.X, e.Y);
            if (features.Count > 0)
            {
                var feature = features[features.Count - 1];
                if (feature.Geometry is Point || feature.Geometry is AbstractGeometryCollection<Point> ||
                    feature.Geometry is LineString || feature.Geometry is AbstractGeometryCollection<LineString> ||
                    feature.Geometry is Polygon || feature.Geometry is AbstractGeometryCollection<Polygon>)
                {
                    // The selection is stored before highlighting because HighlightFeatureBorder
                    // changes the style through _selectedFeatureToDrag rather than through its
                    // argument.
                    _selectedFeatureToDrag = feature;
                    HighlightFeatureBorder(feature);
                    _lastMouseLocation = e.Location;
                    _layer.Invalidate();

                    _layer.EmitRequestRepaint();
                }
            }
            
        }

        private void UpdatePointGeometry(System.Drawing.Point location)
        {
            // A point is not shifted by an offset; it is replaced by the transformed cursor
            // position, so it snaps to the cursor. A collection of points is shifted by the
            // offset instead, so that none of its points is lost.
            if (_selectedFeatureToDrag.Geometry is AbstractGeometryCollection<Point>)
            {
                var mapMode = _map.MapMode;
                Shift((_selectedFeatureToDrag.Geometry as AbstractGeometryCollection<Point>).Collection,
                    mapMode.TransformFromScreenToPixelPointAndWorldPoint(_lastMouseLocation),
                    mapMode.TransformFromScreenToPixelPointAndWorldPoint(location));
                // The stored position advances after each step, so the next shift uses only the
                // distance moved since this event.
                _lastMouseLocation = location;
                _selectedFeatureToDrag.Geometry.UpdateBounds();
                _selectedFeatureToDrag.Geometry.UpdateCentroid(true, true);
                _layer.UpdateBounds();
                return;
            }
            // A single point needs no stored position, since each move replaces it with the
            // transformed cursor position again.
            _selectedFeatureToDrag.Geometry = _map.MapMode.TransformFromScreenToPixelPointAndWorldPoint(location);
        }

        private void UpdatePolygonGeometry(System.Drawing.Point location)
        {
            IList<Polygon> polygons;
            if (_selectedFeatureToDrag.Geometry is AbstractGeometryCollection<Polygon>)
            {
                // For a collection of polygons, every member is read and shifted.
                polygons = (_selectedFeatureToDrag.Geometry as AbstractGeometryCollection<Polygon>).Collection;
            }
            else
            {
                polygons = new List<Polygon> { _selectedFeatureToDrag.Geometry as Polygon };
            }
            var mapMode = _map.MapMode;
            // Both ends of the move are transformed with the current map mode; their difference is
            // the world offset applied to every vertex.
            var pointCurrent = mapMode.TransformFromScreenToPixelPointAndWorldPoint(location);
            var pointPrevious = mapMode.TransformFromScreenToPixelPointAndWorldPoint(_lastMouseLocation);
            foreach (Polygon polygon in polygons)
            {
                // The holes move with the exterior ring.
                foreach (LinearRing ring in new List<LinearRing>(polygon.InteriorRings) { polygon.ExteriorRing })
                {
                    Shift(ring.Vertices, pointPrevious, pointCurrent);
                    // Ring bounds and centroid are refreshed before the polygon's own, then the
                    // feature's and the layer's, so each level is rebuilt from already-updated parts.
                    ring.UpdateBounds();
                    ring.UpdateCentroid(true, true);
                }
                polygon.UpdateCentroid(true, true);
            }
            _lastMouseLocation = location;
            // The feature's bounds are rebuilt, a collection's from each member's, which it
            // refreshes first; a collection's centroid is read from its members' centroids.
            _selectedFeatureToDrag.Geometry.UpdateBounds();
            if (_selectedFeatureToDrag.Geometry is AbstractGeometryCollection<Polygon>)
                _selectedFeatureToDrag.Geometry.UpdateCentroid(true, true);
            _layer.UpdateBounds();
        }

        private void UpdateLineStringGeometry(System.Drawing.Point location)
        {
            IList<LineString> lines;
            if (_selectedFeatureToDrag.Geometry is AbstractGeometryCollection<LineString>)
            {
                // For a collection of lines, every member is read and shifted.
                lines = (_selectedFeatureToDrag.Geometry as AbstractGeometryCollection<LineString>).Collection;
            }
            else
            {
                lines = new List<LineString> { _selectedFeatureToDrag.Geometry as LineString };
            }
            var mapMode = _map.MapMode;
            var pointCurrent = mapMode.TransformFromScreenToPixelPointAndWorldPoint(location);
            var pointPrevious = mapMode.TransformFromScreenToPixelPointAndWorldPoint(_lastMouseLocation);
            foreach (LineString line in lines)
            {
                Shift(line.Vertices, pointPrevious, pointCurrent);
                line.UpdateCentroid(true, true);
            }
            _lastMouseLocation = location;
            // The feature's bounds are rebuilt, a collection's from each member's, which it
            // refreshes first; a collection's centroid is read from its members' centroids.
            _selectedFeatureToDrag.Geometry.UpdateBounds();
            if (_selectedFeatureToDrag.Geometry is AbstractGeometryCollection<LineString>)
                _selectedFeatureToDrag.Geometry.UpdateCentroid(true, true);
            _layer.UpdateBounds();
        }

        /// <summary>
        /// Moves each vertex in place by the offset from pointPrevious to pointCurrent, on both the
        /// plain and the oblique coordinates. For example, with pointPrevious.X 10 and
        /// pointCurrent.X 13, X -= 10 - 13 adds 3 to every vertex X.
        /// </summary>
        private static void Shift(IEnumerable<Point> vertices, Point pointPrevious, Point pointCurrent)
        {
            foreach (Point pt in vertices)
            {
                pt.X -= pointPrevious.X - pointCurrent.X;
                pt.Y -= pointPrevious.Y - pointCurrent.Y;
                pt.ObliqueX -= pointPrevious.ObliqueX - pointCurrent.ObliqueX;
                pt.ObliqueY -= pointPrevious.ObliqueY - pointCurrent.ObliqueY;
            }
        }

        /// <summary>
        /// Undoes HighlightFeatureBorder, choosing its branch the same way: the icon type comes
        /// from the layer's first symbol, or Circle when the layer has no symbols. Point features
        /// drawn with an image icon were never recolored, so nothing changes for them.
        /// </summary>
        private void RestoreBorderColor()
        {
            var iconType = SymbolIconType.Circle;
            var symbols = _layer.Symbols;
            if (symbols != null)
            {
                iconType = ((SimpleSymbol)symbols[0]).Type;
            }

            if (_selectedFeatureToDrag.Geometry is Point || _selectedFeatureToDrag.Geometry is AbstractGeometryCollection<Point>)
            {
                if (iconType != SymbolIconType.Image)
                {
                    if (_isStyleChanged)
                    {
                        ((SimpleSymbol)_selectedFeatureToDrag.Symbols[0]).Pens[0].Color = _originalColor;
                    }
                    else
                    {
                        // Symbols built only for the highlight are dropped, leaving the feature
                        // with no symbols of its own.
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
                    // Pens cloned for the highlight are dropped; the saved color is not used on
                    // this path.
                    _selectedFeatureToDrag.Pens = null;
                }
            }
            _layer.Invalidate();
            _layer.EmitRequestRepaint();

            // Reset so the next highlight starts without a stale saved color or flag.
            _originalColor = Color.Cyan;
            _isStyleChanged = false;
        }

        /// <summary>
        /// Turns the feature's first pen red. A feature with its own pen or symbol is recolored in
        /// place after its color is saved; otherwise the layer's first matching pen or symbol is
        /// cloned and recolored, so the layer's shared style is untouched and only this feature
        /// turns red.
        /// </summary>
        private void HighlightFeatureBorder(Feature feature)
        {
            var iconType = SymbolIconType.Circle;
            var symbols = _layer.Symbols;
            if (symbols != null)
            {
                iconType = ((SimpleSymbol)symbols[0]).Type;
            }
            if (feature.Geometry is Point || feature.Geometry is AbstractGeometryCollection<Point>)
            {
                if (iconType != SymbolIconType.Image)
                {
                    if (_selectedFeatureToDrag.Symbols != null && _selectedFeatureToDrag.Symbols.Count > 0)
                    {
                        _isStyleChanged = true;
                        _originalColor = ((SimpleSymbol)_selectedFeatureToDrag.Symbols[0]).Pens[0].Color;

                        ((SimpleSymbol)_selectedFeatureToDrag.Symbols[0]).Pens[0].Color = Color.Red;
                    }
                    else
                    {
                        var newSymbols = new List<Symbol>();
                        if (_layer.Symbols != null && _layer.Symbols.Count > 0)
                        {
                            var layerSymbol = (SimpleSymbol)_layer.Symbols[0];
                            var newPens = new List<Pen>();
                            newPens.Add((Pen)layerSymbol.Pens[0].Clone());
                            newPens[0].Color = Color.Red;
                            newSymbols.Add(new SimpleSymbol(layerSymbol.Type, layerSymbol.Size, newPens,
                                                            layerSymbol.Brushes));
                            // The scale is copied separately because the constructor takes only
                            // type, size, pens and brushes.
                            newSymbols[0].Scale = layerSymbol.Scale;
                            _selectedFeatureToDrag.Symbols = newSymbols;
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
                    var newPens = new List<Pen>();
                    Pen originalPen = null;
                    // Lines take the layer's first line pen; polygons, the only other kind
                    // selected here, take its first polygon pen.
                    if (feature.Geometry is LineString || feature.Geometry is AbstractGeometryCollection<LineString>)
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
                    // If the layer has no pen of that kind, the feature is left without a
                    // highlight.
                    if (originalPen != null)
                    {
                        _originalColor = originalPen.Color;
                        newPens.Add((Pen)originalPen.Clone());
                        newPens[0].Color = Color.Red;
                        _selectedFeatureToDrag.Pens = newPens;
                    }
                }
            }
        }

        /// <summary>
        /// Accepts an event only for the left button while this button is pressed and the layer is
        /// set, enabled and editable. When it refuses and the layer is set but disabled,
        /// InvalidDrawingEvent is raised whatever the button, so a handler may get it on each
        /// rejected mouse-down or drag move.
        /// </summary>
        private bool IsValid(MouseButton button)
        {
            var isValid = true;
            if (!(button == MouseButton.Left && _pressed && _map != null && _layer != null && _layer.Enabled && _layer.Editable))
            {
                if (_layer != null && !_layer.Enabled && InvalidDrawingEvent != null)
                {
                    InvalidDrawingEvent(this, new EventArgs());
                }
                isValid = false;
            }
            return isValid;
        }

        /// <summary>
        /// The new modifier hides any inherited member of this name; IsValid raises this event, not
        /// an inherited one.
        /// </summary>
        public new event InvalidDrawingHandler InvalidDrawingEvent;
        /// <summary>
        /// Raised on mouse-up with the dragged feature, after its geometry has been moved.
        /// </summary>
        public event EditFeatureEventHandler EditFeatureCompleted;
    }
}

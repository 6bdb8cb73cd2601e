using System;
using System.Collections.Generic;
using System.Drawing;
using Fentafen.Mivolor.Geometries;
using Fentafen.Mivolor.Layers;
using Fentafen.Mivolor.Layers.Vector;
using Point = Fentafen.Mivolor.Geometries.Point;

namespace Fentafen.Mivolor.Controls
{
	/// <summary>
	/// Class that inherits from the IMapButton to create a button to change the coordinates of a feature.
	/// </summary>
	public class EditFeatureMapButton : IMapButton
	{

		#region Private fields
        private bool _pressed;
		private Map _map;
		private bool _isMouseDown;
		private Feature _selectedFeatureToDrag;
		private Fentafen.Mivolor.Layers.Vector.VectorLayer _layer;
		private bool _isStyleChanged;
		private Color _originalColor;
		private System.Drawing.Point _lastMouseLocation = new System.Drawing.Point();
		#endregion

		/// <summary>
		/// Initializes a new instance of the EditFeatureMapButton class.
		/// </summary>
		/// <param name="map">The map used in the editor.</param>
		public EditFeatureMapButton(Map map)
		{
			_map = map;
			// The map holds these handlers and keeps this button alive until UnregisterMap
			// detaches them. Mouse events arrive here only while both are attached.
			_map.MapMouseDown += this.OnMapMouseDown;
            _map.MapMouseUp += this.OnMapMouseUp;
            _map.MapMove += this.OnMapMove;
		}

		/// <summary>
		/// Gets the map used in the editor.
		/// </summary>
		public Map Map
		{
			get
			{
				return _map;
			}
		}

		/// <summary>
		/// Gets or sets the vector layer whose features will be edited.
		/// </summary>
		public Fentafen.Mivolor.Layers.Vector.VectorLayer VectorLayer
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
		/// Unregisters the button from map.
		/// </summary>
		public override void UnregisterMap()
		{
            _map.MapMouseDown -= this.OnMapMouseDown;
            _map.MapMouseUp -= this.OnMapMouseUp;
            _map.MapMove -= this.OnMapMove;
		}

		/// <summary>
		/// Gets or sets a value whether the button is pressed/active for editing mode.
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
                // Releasing the button cancels the current operation. PressedChanged is raised on
                // every set, even when the value does not change.
                if (!_pressed)
				{
					InvalidateCurrentOperation();
				}

				OnPressedChanged(new EventArgs());
            }
		}

		/// <summary>
		/// Gets the cursor that should be used with editing.
		/// </summary>
		public override System.Windows.Forms.Cursor MapCursor
		{
			get
			{
                // Cross only with a map and an enabled layer. In every other case the cursor is
                // No.
                if (_map != null && _layer != null && _layer.Enabled)
				{
					return System.Windows.Forms.Cursors.Cross;
				}
				else
				{
					return System.Windows.Forms.Cursors.No;
				}
            }
		}

		/// <summary>
		/// Invalidates the current operation.
		/// </summary>
		public override void InvalidateCurrentOperation()
		{
        }

		/// <summary>
        /// Event that must be triggered when the layer is not enabled to notify the user the editing is not working.
		/// </summary>
        public event InvalidDrawingHandler InvalidDrawingEvent;

        /// <summary>
        /// Event that triggers when editing a feature is completed.
        /// </summary>
        public event EditFeatureEventHandler EditFeatureCompleted;

        /// <summary>
        /// When the map has a mouse move event.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnMapMove(object sender, MapMouseEventArgs e)
        {
            if (_selectedFeatureToDrag == null)
            {
                return;
            }

            if (!IsValid(e.ChangedButton))
            {
                return;
            }

            // Only these six geometry kinds are ever stored in _selectedFeatureToDrag, because
            // OnMapMouseDown filters them.
            if (_selectedFeatureToDrag.Geometry is Point || _selectedFeatureToDrag.Geometry is MultiPoint)
            {
                UpdatePointGeometry(e.Location);
            }
            else if (_selectedFeatureToDrag.Geometry is LineString || _selectedFeatureToDrag.Geometry is MultiLineString)
            {
                UpdateLineStringGeometry(e.Location);
            }
            else if (_selectedFeatureToDrag.Geometry is Polygon || _selectedFeatureToDrag.Geometry is MultiPolygon)
            {
                UpdatePolygonGeometry(e.Location);
            }

            // Redraws after every move so the dragged feature follows the mouse.
            _layer.Draw();
        }

        /// <summary>
        /// When the map has a mouse up event.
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

            // EditFeatureCompleted handlers receive the feature while it still has its red
            // highlight.
            EditFeatureEventArgs args = new EditFeatureEventArgs(_selectedFeatureToDrag);

            if (EditFeatureCompleted != null)
            {
                EditFeatureCompleted(this, args);
            }

            _isMouseDown = false;
            // RestoreBorderColor reads _selectedFeatureToDrag, so it must run before the field is
            // cleared.
            RestoreBorderColor();
            _selectedFeatureToDrag = null;
        }

		/// <summary>
        /// When the map has a mouse down event.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnMapMouseDown(object sender, MapMouseEventArgs e)
        {
            if (!IsValid(e.ChangedButton))
            {
                return;
            }

            // Set even when nothing is hit. Without a selected feature, a later mouse up does
            // nothing.
            _isMouseDown = true;

            List<Feature> selectedFeatures = _layer.SelectGeometries(e.X, e.Y);
            if (selectedFeatures.Count > 0)
            {
                // When several features are hit, the last one returned by SelectGeometries is
                // dragged.
                Feature feature = selectedFeatures[selectedFeatures.Count - 1];

                if (feature.Geometry is Point || feature.Geometry is MultiPoint || feature.Geometry is LineString || feature.Geometry is MultiLineString || feature.Geometry is Polygon || feature.Geometry is MultiPolygon)
                {
                    // Assigned before HighlightFeatureBorder because that method reads this field,
                    // not only its parameter.
                    _selectedFeatureToDrag = feature;
                    HighlightFeatureBorder(feature);
                    // Records where the drag starts, so the first move shifts the feature by the
                    // distance from the press point.
                    _lastMouseLocation = e.Location;

                    _layer.Draw();
                }
            }
		}

        /// <summary>
        /// Update point geometry.
        /// </summary>
        /// <param name="location"></param>
        private void UpdatePointGeometry(System.Drawing.Point location)
        {
            if (_selectedFeatureToDrag.Geometry is MultiPoint)
            {
                // A MultiPoint is shifted by the drag delta, as lines are, so none of its points
                // is lost.
                List<Point> points = (_selectedFeatureToDrag.Geometry as MultiPoint).Points;
                Point location1 = location.TransformPoint(_map, points[points.Count - 1]);
                Point location2 = _lastMouseLocation.TransformPoint(_map, points[points.Count - 1]);
                Shift(points, location1, location2);
                _lastMouseLocation = location;
                _selectedFeatureToDrag.Geometry.UpdateBounds();
                _layer.UpdateBounds();
                return;
            }
            // The whole geometry is replaced by a new point from TransformPoint, with the current
            // point as the reference.
            Point newLocation = location.TransformPoint(_map, _selectedFeatureToDrag.Geometry as Point);
            _selectedFeatureToDrag.Geometry = newLocation;
        }

        /// <summary>
        /// Update polygon geometry.
        /// </summary>
        /// <param name="location"></param>
        private void UpdatePolygonGeometry(System.Drawing.Point location)
        {
            List<Polygon> polygons;
            if (_selectedFeatureToDrag.Geometry is MultiPolygon)
            {
                // Every member of a MultiPolygon is moved.
                polygons = (_selectedFeatureToDrag.Geometry as MultiPolygon).Polygons;
            }
            else
            {
                polygons = new List<Polygon> { _selectedFeatureToDrag.Geometry as Polygon };
            }
            Polygon polygon = polygons[0];

            // Both mouse positions use the same reference vertex, so their difference is the drag
            // delta in map units. Example: the last position maps to (100, 50) and the current one
            // to (103, 48). Then location2 - location1 is (-3, 2), and every vertex gets X += 3, Y
            // -= 2.
            Point location1 = location.TransformPoint(_map, polygon.ExteriorRing.Vertices[polygon.ExteriorRing.Vertices.Count - 1]);
            Point location2 = _lastMouseLocation.TransformPoint(_map, polygon.ExteriorRing.Vertices[polygon.ExteriorRing.Vertices.Count - 1]);
            // The holes move with the exterior ring. Bounds are refreshed from the inside out: ring,
            // then feature (a MultiPolygon refreshes each polygon's first), then layer. That way
            // each cached extent covers the moved vertices.
            foreach (Polygon member in polygons)
            foreach (LinearRing ring in new List<LinearRing>(member.InteriorRings) { member.ExteriorRing })
            {
                Shift(ring.Vertices, location1, location2);
                ring.UpdateBounds();
            }
            // Updated only after the shift, so the next move applies only the new distance.
            // Updating it before the transforms would make the delta zero.
            _lastMouseLocation = location;

            _selectedFeatureToDrag.Geometry.UpdateBounds();
            _layer.UpdateBounds();
        }

        /// <summary>
        /// Update linestring geometry.
        /// </summary>
        /// <param name="location"></param>
        private void UpdateLineStringGeometry(System.Drawing.Point location)
        {
            List<LineString> lineStrings;
            if (_selectedFeatureToDrag.Geometry is MultiLineString)
            {
                // Every member of a MultiLineString is moved.
                lineStrings = (_selectedFeatureToDrag.Geometry as MultiLineString).LineStrings;
            }
            else
            {
                lineStrings = new List<LineString> { _selectedFeatureToDrag.Geometry as LineString };
            }
            LineString lineString = lineStrings[0];

            // Same delta method as for polygons, using the last vertex as the reference.
            Point location1 = location.TransformPoint(_map, lineString.Vertices[lineString.Vertices.Count - 1]);
            Point location2 = _lastMouseLocation.TransformPoint(_map, lineString.Vertices[lineString.Vertices.Count - 1]);
            foreach (LineString member in lineStrings)
            {
                Shift(member.Vertices, location1, location2);
            }
            _lastMouseLocation = location;

            // A MultiLineString refreshes each line's bounds before its own.
            _selectedFeatureToDrag.Geometry.UpdateBounds();
            _layer.UpdateBounds();
        }

        /// <summary>
        /// Shifts each vertex by the drag delta, location2 - location1. Assigning through the
        /// foreach variable works only because Point is a class, so the vertices are shifted in
        /// place. Oblique coordinates get the same delta, so both coordinate sets stay in step.
        /// </summary>
        private static void Shift(IEnumerable<Point> vertices, Point location1, Point location2)
        {
            foreach (Point point in vertices)
            {
                point.X -= location2.X - location1.X;
                point.Y -= location2.Y - location1.Y;
                point.ObliqueX -= location2.ObliqueX - location1.ObliqueX;
                point.ObliqueY -= location2.ObliqueY - location1.ObliqueY;
            }
        }

        /// <summary>
        /// Restore border color back to original.
        /// </summary>
        private void RestoreBorderColor()
        {
            // Must decide the same way as HighlightFeatureBorder: use the layer's first symbol
            // type, or Circle when the layer has none. Otherwise restore and highlight would
            // disagree.
            SymbolIconType type = SymbolIconType.Circle;
            if (_layer.Symbols != null)
            {
                type = (_layer.Symbols[0] as SimpleSymbol).Type;
            }

            if (_selectedFeatureToDrag.Geometry is Point || _selectedFeatureToDrag.Geometry is MultiPoint)
            {
                if (type != SymbolIconType.Image)
                {
                    // _isStyleChanged means the feature had its own style, so only its color is
                    // put back.
                    if (_isStyleChanged)
                    {
                        (_selectedFeatureToDrag.Symbols[0] as SimpleSymbol).Pens[0].Color = _originalColor;
                    }
                    else
                    {
                        // The highlight created these symbols, so they are removed and the point
                        // falls back to the layer style.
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
                    // The highlight created these pens, so they are removed and the feature falls
                    // back to the layer pens.
                    _selectedFeatureToDrag.Pens = null;
                }
            }

            _layer.Draw();
            // Reset so that no color or flag carries over to the next drag.
            _originalColor = Color.Cyan;
            _isStyleChanged = false;
        }

        /// <summary>
        /// Highlight feature border.
        /// </summary>
        /// <param name="feature"></param>
        private void HighlightFeatureBorder(Feature feature)
        {
            SymbolIconType type = SymbolIconType.Circle;
            if (_layer.Symbols != null)
            {
                type = (_layer.Symbols[0] as SimpleSymbol).Type;
            }

            if (feature.Geometry is Point || feature.Geometry is MultiPoint)
            {
                if (type != SymbolIconType.Image)
                {
                    // The feature has its own symbol. Its color is saved and the restore recolors
                    // it instead of removing it.
                    if (_selectedFeatureToDrag.Symbols != null && _selectedFeatureToDrag.Symbols.Count > 0)
                    {
                        _isStyleChanged = true;
                        _originalColor = (_selectedFeatureToDrag.Symbols[0] as SimpleSymbol).Pens[0].Color;
                        (_selectedFeatureToDrag.Symbols[0] as SimpleSymbol).Pens[0].Color = Color.Red;
                    }
                    else
                    {
                        // Point without its own symbols: red symbols are built from a copy of the
                        // layer's first pen. If the layer has no symbols, nothing is assigned and
                        // the point is not highlighted.
                        List<Symbol> symbols = new List<Symbol>();
                        if (_layer.Symbols != null && _layer.Symbols.Count > 0)
                        {
                            SimpleSymbol layerSorage = _layer.Symbols[0] as SimpleSymbol;
                            List<Pen> pens = new List<Pen>();
                            // The layer pen is cloned so that recoloring affects only this
                            // feature, not every feature drawn with the layer style.
                            pens.Add(layerSorage.Pens[0].Clone() as Pen);
                            pens[0].Color = Color.Red;
                            symbols.Add(new SimpleSymbol(layerSorage.Type, layerSorage.Size, pens, layerSorage.Brushes));
                            symbols[0].Scale = layerSorage.Scale;
                            _selectedFeatureToDrag.Symbols = symbols;
                        }
                    }
                }
            }
            else
            {
                // Lines and polygons follow the same rule using Pens. Existing pens are recolored,
                // and the original color is kept for the restore.
                if (_selectedFeatureToDrag.Pens != null && _selectedFeatureToDrag.Pens.Count > 0)
                {
                    _isStyleChanged = true;
                    _originalColor = _selectedFeatureToDrag.Pens[0].Color;
                    _selectedFeatureToDrag.Pens[0].Color = Color.Red;
                }
                else
                {
                    List<Pen> pens = new List<Pen>();
                    Pen layerPen = null;
                    // The layer pen is chosen by geometry kind: LinePens for lines, PolygonPens
                    // for polygons.
                    if (feature.Geometry is LineString || feature.Geometry is MultiLineString)
                    {
                        if (_layer.LinePens != null && _layer.LinePens.Count > 0)
                        {
                            layerPen = _layer.LinePens[0];
                        }
                    }
                    else
                    {
                        if (_layer.PolygonPens != null && _layer.PolygonPens.Count > 0)
                        {
                            layerPen = _layer.PolygonPens[0];
                        }
                    }

                    // _isStyleChanged stays false here, so the restore removes these pens rather
                    // than recoloring them.
                    if (layerPen != null)
                    {
                        _originalColor = layerPen.Color;
                        pens.Add(layerPen.Clone() as Pen);
                        pens[0].Color = Color.Red;
                        _selectedFeatureToDrag.Pens = pens;
                    }
                }
            }
        }

        /// <summary>
        /// Checks if the layer if valid to edit on
        /// </summary>
        /// <param name="button"></param>
        private bool IsValid(MouseButton button)
        {
            bool returnValue = true;
            // Editing needs the left button, a pressed button, a map, and an enabled, editable
            // layer.
            if (button != MouseButton.Left || !this._pressed || this._map == null || this._layer == null ||
                !this._layer.Enabled || !this._layer.Editable)
            {
                // Only a disabled layer raises InvalidDrawingEvent; the other failures reject
                // silently. This runs on every mouse event, so the event can fire repeatedly.
                if (this._layer != null && !this._layer.Enabled)
                {
                    if(InvalidDrawingEvent != null)
                    {
                        InvalidDrawingEvent(this, new EventArgs());
                    }
                }
                
                returnValue = false;
            } //end if
            return returnValue;
        }
    }//end class EditFeatureMapButton
}//end namespace Fentafen.Mivolor.Controls

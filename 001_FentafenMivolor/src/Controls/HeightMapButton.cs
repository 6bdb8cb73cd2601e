/*
 * Measures the height of an object on a discrete oblique image with two clicks on the map. The
 * first click anchors a line string feature in the vector layer and computes the image's vertical
 * direction at that point. Mouse moves then slide the line's second vertex along that direction.
 * The next click fixes it, computes the height from the first two vertices, labels it and raises
 * HeightMeasured. The in-progress line is tracked only by its index in the layer, so VectorLayer
 * must be set before the button is pressed and clicked. View or orientation changes remove the
 * features the button has added or copied.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using System.Windows.Forms;
using Mivolor.Controls.Geometries;
using Mivolor.Controls.Vector;

namespace Fentafen.Mivolor.Controls
{
    /// <summary>
    /// A map button that measures the height of an object in the image.
    /// </summary>
    public class HeightMapButton : IMapButton
    {
        #region Events

        /// <summary>
        /// Occurs when the Height button is pressed and a height has been measured.
        /// </summary>
        public event SingleValueMeasuredEventHandler HeightMeasured;

        #endregion

        #region Members

        /// <summary>
        /// Screen position of the anchoring click; BlockPoint snaps later cursor positions onto the
        /// vertical direction through it.
        /// </summary>
        private bool _pressed;
        private Map _map;
        private VectorLayer _layer;
        /// <summary>
        /// Angle in radians of the image's vertical direction at the anchor point; falls back to
        /// PI/2 when the image info returns NaN.
        /// </summary>
        private double _angleVerticalDirection;
        private System.Drawing.Point _lastPoint;
        /// <summary>
        /// Lines and labels this button has added or copied, kept so that view or orientation
        /// changes can delete them.
        /// </summary>
        private List<Feature> _allHeightFeatures = new List<Feature>();
        /// <summary>
        /// Features added by measurements since the last InvalidateCurrentOperation call; copied
        /// features are not added here.
        /// </summary>
        private List<Feature> _currentFeatures = new List<Feature>();
        public SystemOfUnits SystemOfUnits = SystemOfUnits.MetricSystem;

        /// <summary>
        /// Layer index of the line string being measured, or -1 when no measurement is in progress.
        /// </summary>
        private int _lastLineStringIndex = -1;

        #endregion

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="HeightMapButton"/> class
        /// and registers its events from the map.
        /// </summary>
        /// <param name="map">Corresponding map.</param>
        public HeightMapButton(Map map)
        {
            _map = map;
            // Both the public and the internal view and orientation notifications are handled, so
            // either kind cancels the measurement; UnregisterMap detaches the same six handlers.
            _map.MapClick += OnMapClick;
            _map.MapMove += OnMapMove;
            _map.ViewChanged += OnViewChanged;
            _map.InternalViewChanged += OnViewChanged;
            _map.OrientationChanged += OnOrientationChanged;
            _map.InternalOrientationChanged += OnOrientationChanged;
        }

        /// <summary>
        /// Unregisters from Map events.
        /// </summary>
        public override void UnregisterMap()
        {
            _map.MapClick -= OnMapClick;
            _map.MapMove -= OnMapMove;
            _map.ViewChanged -= OnViewChanged;
            _map.InternalViewChanged -= OnViewChanged;
            _map.OrientationChanged -= OnOrientationChanged;
            _map.InternalOrientationChanged -= OnOrientationChanged;
        }

        #endregion

        #region EventHandlers

        /// <summary>
        /// Raises the <see cref="HeightMeasured"/> event.
        /// </summary>
        /// <param name="e"></param>
        protected virtual void OnHeightMeasured(SingleValueMeasuredEventArgs e)
        {
            if (HeightMeasured != null)
            {
                HeightMeasured(this, e);
            }
        }

        #endregion

        #region IMapButton Members

        public override bool Pressed
        {
            get { return _pressed; }
            set
            {
                // Releasing the button cancels any half-drawn line before listeners hear of the
                // change.
                _pressed = value;
                if (_pressed == false)
                {
                    InvalidateCurrentOperation();
                }
                OnPressedChanged(new EventArgs());
            }
        }

        /// <summary>
        /// Gets the cursor corresponding to this map button.
        /// </summary>
        public override Cursor MapCursor
        {
            get
            {
                // Outside a non-ortho discrete view the tool shows the No cursor, and its click
                // and move handlers return without doing anything.
                if (!IsToolAvailable())
                    return System.Windows.Forms.Cursors.No;

                return Cursors.Cross;

            }
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Gets or sets the VectorLayer where tool operations are stored.
        /// </summary>
        public VectorLayer VectorLayer
        {
            get { return _layer; }
            set
            {
                // The pending line is cancelled against the old layer first, because its stored
                // index refers to a position in that layer.
                InvalidateCurrentOperation();
                _layer = value;
            }
        }

        /// <summary>
        /// Returns the live list, so callers see features added later and the clearing done by
        /// InvalidateCurrentOperation.
        /// </summary>
        public List<Feature> CurrentFeatures
        {
            get
            {
                return _currentFeatures;
            }
        }

        /// <summary>
        /// Pens applied to new and copied measurement lines; when null or empty the features keep
        /// their default pens.
        /// </summary>
        public List<Pen> LinePen
        {
            get; set;
        }

        #endregion

        #region Map Events Handling

        private void OnMapClick(object sender, MapMouseEventArgs e)
        {
            if (!_pressed || _map == null) return;
            if (!IsToolAvailable()) return;

            // A click completes the measurement only once a mouse move has given the line its
            // second vertex; a click before that takes the else branch, which re-anchors and
            // appends to the same line instead.
            if (_lastLineStringIndex != -1 && _layer.FeatureCount > _lastLineStringIndex &&
                _layer[_lastLineStringIndex].Geometry is LineString &&
                ((LineString)_layer[_lastLineStringIndex].Geometry).Vertices.Count >= 2)
            {
                // The clicked position is snapped onto the vertical direction through the anchor,
                // just as during mouse moves.
                System.Drawing.Point point2 = BlockPoint(e.X, e.Y);
                int diffX = point2.X;
                int diffY = point2.Y;
                global::Mivolor.Controls.Geometries.Point p = TransformPoint(_layer, diffX, diffY, false);
                if (p != null) AddPoint(_layer, p, false);

                global::Mivolor.Controls.Geometries.LineString measuringLine = (global::Mivolor.Controls.Geometries.LineString)_layer[_lastLineStringIndex].Geometry;
                // Height comes from vertices 0 and 1, the anchor and the last mouse-move position;
                // the vertex this click appended becomes the third and only sets where the label
                // goes.
                double height = _map.DiscreteImageInfo.CalculateHeight(measuringLine.Vertices[0].ObliqueX, measuringLine.Vertices[0].ObliqueY, measuringLine.Vertices[1].ObliqueX, measuringLine.Vertices[1].ObliqueY);

                if (!Double.IsNaN(height))
                {
                    if (p != null)
                    {
                        Feature textFeature = new Feature(new GeographicText(p, SystemOfUnits.GetLengthAsString(height)));
                        _allHeightFeatures.Add(textFeature);
                        _currentFeatures.Add(textFeature);
                        _layer.AddFeature(textFeature);
                    }

                    // The line is tagged and the event raised only when a height was obtained; a
                    // NaN height leaves the unlabelled line in the layer.
                    _layer[_lastLineStringIndex].Attributes.SetAttributte("Type", ParameterType.STRINGTYPE, "HeightMeasurement");

                    OnHeightMeasured(new SingleValueMeasuredEventArgs(height, _map, true));
                }

                // Reset whether or not a height was found, so the next click starts a new line and
                // this one stays in the layer.
                _lastLineStringIndex = -1;
            }
            else
            {
                // The anchor's screen position is kept for BlockPoint, while the vertex added here
                // goes through the world transformation without snapping.
                _lastPoint = new System.Drawing.Point(e.X, e.Y);

                global::Mivolor.Controls.Geometries.Point p = TransformPoint(_layer, e.X, e.Y, false);
                if (p != null) AddPoint(_layer, p, false);

                // Recomputed on every anchoring click, so re-anchoring also changes the snapping
                // direction.
                UpdateAngleVerticalDirection(e.X, e.Y);
            }
            _layer.Invalidate(); _layer.EmitRequestRepaint();
        }

        private bool IsToolAvailable()
        {
            return _map.View == ViewType.Discrete && _map.Orientation != OrientationType.Ortho;
        }

        private void OnMapMove(object sender, MapMouseEventArgs e)
        {
            // Moves are ignored until a click has started a line.
            if (!_pressed || _lastLineStringIndex == -1 || _map == null || !IsToolAvailable()) return;
            System.Drawing.Point point2 = BlockPoint(e.X, e.Y);
            int diffX = point2.X;
            int diffY = point2.Y;

            // With useTrick the new vertex keeps the previous vertex's X and Y, and AddPoint
            // replaces the line's last vertex, once it has two, instead of appending.
            global::Mivolor.Controls.Geometries.Point p = TransformPoint(_layer, diffX, diffY, true);
            if (p != null) AddPoint(_layer, p, true);
            _layer.Invalidate(); _layer.EmitRequestRepaint();
        }

        private System.Drawing.Point BlockPoint(int x, int y)
        {
            System.Drawing.Point Point2 = new System.Drawing.Point(x, y);
            // Keeps the cursor's Y and derives X so the point lies on the line through the anchor
            // at the vertical angle. Example: anchor (100, 200), angle PI/4, cursor (150, 170)
            // gives X = 100 + (170 - 200) / 1 = 70, so (70, 170). At PI/2 the tangent is huge and
            // X stays at the anchor's.
            Point2.X = _lastPoint.X + Convert.ToInt32((Point2.Y - _lastPoint.Y) / Math.Tan(_angleVerticalDirection));
            return Point2;
        }

        /// <summary>
        /// Converts a screen point to a pixel point; in a usable view X and Y are then overwritten
        /// either with the line's last vertex or with the world position of the oblique
        /// coordinates. Returns null when that source is unavailable, and callers then add no
        /// vertex.
        /// </summary>
        private global::Mivolor.Controls.Geometries.Point TransformPoint(VectorLayer layerM, int x, int y, bool useTrick)
        {
            System.Drawing.Point Point2 = new System.Drawing.Point(x, y);
            global::Mivolor.Controls.Geometries.Point point = _map.MapMode.TransformFromScreenToPixelPoint(Point2);

            if (IsToolAvailable())
            {
                if (useTrick)
                {
                    if (layerM.FeatureCount > _lastLineStringIndex &&
                        layerM[_lastLineStringIndex].Geometry is
                            LineString)
                    {
                        global::Mivolor.Controls.Geometries.LineString measurementLine =
                            (global::Mivolor.Controls.Geometries.LineString)layerM[_lastLineStringIndex].Geometry;

                        // Only X and Y are replaced, so the rest of the point still comes from the
                        // snapped screen position.
                        point.X = measurementLine.Vertices[measurementLine.Vertices.Count - 1].X;
                        point.Y = measurementLine.Vertices[measurementLine.Vertices.Count - 1].Y;
                    }
                    else
                        return null;
                }
                else
                {
                    XY double_world_point = new XY(point.ObliqueX, point.ObliqueY);
                    // A null world point means the oblique coordinates could not be placed in the
                    // map projection.
                    XY world_point = _map.DiscreteImageInfo.TransformPointToWorld(double_world_point, _map.Projection.Name);

                    if (world_point == null) return null;

                    point.X = world_point.X;
                    point.Y = world_point.Y;
                }
            }
            return point;
        }

        /// <summary>
        /// Adds a vertex to the in-progress line, creating the line and its feature on first use.
        /// With removePrevious the last vertex is replaced instead, but only once the line has more
        /// than one vertex, so the anchor vertex is never removed.
        /// </summary>
        private void AddPoint(VectorLayer layerM, global::Mivolor.Controls.Geometries.Point point,
                              bool removePrevious)
        {
            global::Mivolor.Controls.Geometries.LineString measurementLineString = null;
            bool newLineString = false;
            if (_lastLineStringIndex == -1)
            {
                measurementLineString = new global::Mivolor.Controls.Geometries.LineString();
                // The line's index is taken as the current feature count, relying on AddFeature
                // placing it at the end; every later lookup by _lastLineStringIndex depends on
                // this.
                _lastLineStringIndex = layerM.FeatureCount;
                newLineString = true;
            }
            else if (layerM.FeatureCount > _lastLineStringIndex &&
                     layerM[_lastLineStringIndex].Geometry is global::Mivolor.Controls.Geometries.LineString)
                measurementLineString =
                    (global::Mivolor.Controls.Geometries.LineString)layerM[_lastLineStringIndex].Geometry;

            if (measurementLineString != null)
            {
                if (measurementLineString.Vertices.Count > 1)
                {
                    if (removePrevious)
                        measurementLineString.Vertices.RemoveAt(measurementLineString.Vertices.Count - 1);
                }
                measurementLineString.Vertices.Add(point);
                // The feature enters the layer only after its first vertex has been added, so the
                // line is never in the layer empty.
                if (newLineString)
                {
                    Feature textFeature = new Feature(measurementLineString);
                    if (LinePen != null && LinePen.Count > 0)
                    {
                        textFeature.Pens = LinePen;
                    }
                    _allHeightFeatures.Add(textFeature);
                    _currentFeatures.Add(textFeature);
                    layerM.AddFeature(textFeature);
                }
                measurementLineString.UpdateBounds();
            }
        }

        private void OnOrientationChanged(object sender, OrientationEventArgs e)
        {
            InvalidateCurrentOperation();
            // The features in _allHeightFeatures are removed along with the pending line, since
            // they were placed for the previous orientation.
            if (_allHeightFeatures.Count > 0)
            {
                foreach (Feature F in _allHeightFeatures)
                {
                    _layer.DeleteFeature(F);
                }
                _allHeightFeatures.Clear();
                _layer.Invalidate(); _layer.EmitRequestRepaint();
            }
        }

        private void OnViewChanged(object sender, ViewEventArgs e)
        {
            // Same cleanup as an orientation change.
            InvalidateCurrentOperation();
            if (_allHeightFeatures.Count > 0)
            {
                foreach (Feature F in _allHeightFeatures)
                {
                    _layer.DeleteFeature(F);
                }
                _allHeightFeatures.Clear();
                _layer.Invalidate(); _layer.EmitRequestRepaint();
            }
        }

        private void UpdateAngleVerticalDirection(int x, int y)
        {
            System.Drawing.Point point = new System.Drawing.Point(x, y);
            global::Mivolor.Controls.Geometries.Point mapPoint = _map.MapMode.TransformFromScreenToPixelPoint(point);
            _angleVerticalDirection = _map.DiscreteImageInfo.CalculateHeightMeasuringAngle(mapPoint.ObliqueX, mapPoint.ObliqueY);
            // NaN falls back to a vertical direction, under which BlockPoint keeps the anchor's X.
            if (Double.IsNaN(_angleVerticalDirection)) _angleVerticalDirection = Math.PI / 2;
        }

        #endregion

        #region Interface Methods


        public override void InvalidateCurrentOperation()
        {
            // Deletes the pending line by index only if that slot still holds a line string;
            // completed measurements have index -1 and stay in the layer.
            if (_lastLineStringIndex != -1 && _layer.FeatureCount > _lastLineStringIndex &&
                _layer[_lastLineStringIndex].Geometry is global::Mivolor.Controls.Geometries.LineString)
            {
                _layer.DeleteFeature(_lastLineStringIndex);
                _lastLineStringIndex = -1;
                _layer.Invalidate(); _layer.EmitRequestRepaint();
            }

            // Cleared even when nothing was pending, so CurrentFeatures starts empty after each
            // cancellation.
            _currentFeatures.Clear();
        }

        #endregion

        public void CopyFeatures(List<Feature> features, SingleValueMeasuredEventArgs e)
        {
            // Copies lines and labels into VectorLayer only in a usable view; they go into
            // _allHeightFeatures so a later view or orientation change removes them, but not into
            // _currentFeatures. Features with other geometry types are skipped.
            if (!IsToolAvailable()) return;

            foreach (Feature F in features)
            {
                if (F.Geometry is LineString)
                {
                    CopyLineString(F.Geometry as LineString);
                }
                else if (F.Geometry is GeographicText)
                {
                    GeographicText gtext = F.Geometry as GeographicText;
                    // The new label is built from the original text feature as its position, with
                    // the same text.
                    GeographicText cGtext = new GeographicText(gtext, gtext.Text);
                    Feature textFeature = new Feature(cGtext);
                    VectorLayer.AddFeature(textFeature);
                    _allHeightFeatures.Add(textFeature);
                }
            }
            VectorLayer.UpdateBounds(); 
            VectorLayer.Invalidate(); VectorLayer.EmitRequestRepaint();
        }

        /// <summary>
        /// Copy the linestring at the same geographical location (works only for LineString Geometry)
        /// </summary>
        /// <param name="copyLinestring">Copied Feature</param>
        private void CopyLineString(LineString copyLinestring)
        {
            // Builds a new line from Point objects constructed from each source vertex, then gives
            // it the button's pens.
            LineString lineString = new LineString();
            Feature feature = new Feature(lineString);
            if (LinePen != null && LinePen.Count > 0)
            {
                feature.Pens = LinePen;
            }
            foreach (global::Mivolor.Controls.Geometries.Point p in copyLinestring.Vertices)
            {
                global::Mivolor.Controls.Geometries.Point point = new global::Mivolor.Controls.Geometries.Point(p);
                lineString.Vertices.Add(point);
            }
            lineString.UpdateBounds();
            lineString.UpdateBounds();
            if (_layer.Collection.Count > 0)
            {
                // The copy gets an FID one above the largest in the layer; in an empty layer it
                // keeps the FID it was created with.
                int maxFid = _layer.Collection.Max(f => f.Geometry.FID);
                feature.Geometry.FID = maxFid + 1;
            }
            VectorLayer.AddFeature(feature);
            _allHeightFeatures.Add(feature);

        }
    }
}

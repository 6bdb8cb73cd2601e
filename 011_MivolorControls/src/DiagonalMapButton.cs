/*
 * Measures a diagonal in a discrete image view by combining a horizontal ground length with a
 * vertical height. The user draws a three-point line through the base class: the first two
 * vertices give the horizontal length, and while the third is placed the pointer is held on the
 * image's vertical direction through the anchor point, whose angle is recorded as each early
 * vertex is drawn. On the third vertex the tool adds a reference line from the first to the third
 * vertex, labels it with the Pythagorean length and raises OnDiagonalMeasured. Any view or
 * orientation change deletes the drawn features.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using System.Windows.Forms;
using Mivolor.Controls.Vector;
using Mivolor.Controls.Geometries;
using Mivolor.Controls.Projections;
using Mivolor.Controls.Properties;

namespace Mivolor.Controls
{
    public class DiagonalMapButton : DrawLineStringMapButton
    {
        #region Fields

        /// <summary>
        /// Screen position of the latest vertex drawn while the line had at most two vertices;
        /// BlockPoint uses it as the anchor of the vertical constraint.
        /// </summary>
        private System.Drawing.Point _lastPoint;
        /// <summary>
        /// Angle in radians of the image's vertical direction at _lastPoint, as returned by
        /// CalculateHeightMeasuringAngle, or 0 when that call gives NaN.
        /// </summary>
        private double _angleVerticalDirection;
        /// <summary>
        /// Height between the second and third vertices, computed from their oblique image
        /// coordinates.
        /// </summary>
        private double _height;
        /// <summary>
        /// Mercator length of the segment between the first two vertices.
        /// </summary>
        private double _length;

        /// <summary>
        /// Unit system used to format the length label.
        /// </summary>
        public SystemOfUnits SystemOfUnits = SystemOfUnits.MetricSystem;

        #endregion
        public event SingleValueMeasuredEventHandler OnDiagonalMeasured;

        #region Constructor

        /// <summary>
        /// Passes false to the base constructor and subscribes to the public and internal view and
        /// orientation events; UnregisterMap removes the same four handlers.
        /// </summary>
        public DiagonalMapButton(Map map)
            : base(map, false)
        {
            ToolType = ToolTypes.DiagonalMapButton;
            DrawLineStringEvent += new DrawLineStringEventHandler(DiagonalMapButton_DrawLineStringEvent);
            Map.ViewChanged += new ViewChangedEventHandler(OnViewChanged);
            Map.InternalViewChanged += new ViewChangedEventHandler(OnViewChanged);
            Map.OrientationChanged += new OrientationChangedEventHandler(OnOrientationChanged);
            Map.InternalOrientationChanged += new OrientationChangedEventHandler(OnOrientationChanged);
        }

        #endregion

        #region Properties
        public override Cursor MapCursor
        {
            get
            {
                // Shows a cross only when a map and an enabled vector layer exist and the current
                // view allows the tool.
                if (Map != null && VectorLayer != null &&
                  VectorLayer.Enabled && IsToolAvailable())
                {
                    return Cursors.Cross;
                }
                else
                {
                    return Cursors.No;
                }
            }
        }

        #endregion

        #region Methods
        public override void InvalidateCurrentOperation()
        {
            base.InvalidateCurrentOperation();
        }

        public override void UnregisterMap()
        {
            Map.ViewChanged -= OnViewChanged;
            Map.InternalViewChanged -= OnViewChanged;
            Map.OrientationChanged -= OnOrientationChanged;
            Map.InternalOrientationChanged -= OnOrientationChanged;
        }

        protected override void OnToolStateChanged(ToolStates state)
        {
            // State changes reach the map only while the tool can be used.
            if (Map != null && VectorLayer != null &&
              VectorLayer.Enabled && IsToolAvailable())
            {
                Map.OnToolStateChanged(new ToolStateChangedArgs(ToolType, state));
            }
        }

        /// <summary>
        /// Optional pens for the reference line; when null or empty, each reference line gets its
        /// own new red pen.
        /// </summary>
        public List<Pen> ReferenceLinePen { get; set; }

        /// <summary>
        /// Runs for each drawn vertex: with up to two vertices it records the anchor and vertical
        /// angle, and with more it completes the measurement.
        /// </summary>
        private void DiagonalMapButton_DrawLineStringEvent(object sender, DrawLineStringEventArgs args)
        {
            var currentLineString = CurrentFeature.Geometry as LineString;
            if (currentLineString.Vertices.Count > 2)
            {
                var pointList = new List<Mivolor.Controls.Geometries.Point>();
                pointList.Add(currentLineString.Vertices[0]);
                pointList.Add(currentLineString.Vertices[1]);
                var lineStringHorizontal = new LineString(pointList);
                // Only vertices 0 and 1 form the horizontal leg whose Mercator length is taken.
                _length = lineStringHorizontal.MercatorLength;
                // The height uses the oblique image coordinates of vertices 1 and 2, not world
                // coordinates.
                _height = Map.DiscreteImageInfo.CalculateHeight(currentLineString.Vertices[1].ObliqueX, currentLineString.Vertices[1].ObliqueY,
                    currentLineString.Vertices[2].ObliqueX, currentLineString.Vertices[2].ObliqueY);
                                
                // Removing vertex 1 and appending vertex 2 turns the reused list into the diagonal
                // from vertex 0 to vertex 2.
                pointList.RemoveAt(1);
                pointList.Add(currentLineString.Vertices[2]);
                var refenceLine = new LineString(pointList);
                var refenceLineFeature = new Feature(refenceLine);
                if (ReferenceLinePen != null && ReferenceLinePen.Count > 0)
                {
                    refenceLineFeature.Pens = ReferenceLinePen;
                }
                else
                {
                    refenceLineFeature.Pens = new List<Pen>();
                    refenceLineFeature.Pens.Add(new Pen(Color.Red));
                }

                refenceLine.UpdateBounds();
                refenceLine.UpdateCentroid(true, true);



                // The measured line gets an FID one above the largest in the layer, taken before
                // the reference line is added; an empty layer leaves its FID unchanged.
                if (VectorLayer.Collection.Count > 0)
                {
                    int FIDValue = VectorLayer.Collection.Max(l => l.Geometry.FID);
                    CurrentFeature.Geometry.FID = FIDValue + 1;
                }

                VectorLayer.AddFeature(refenceLineFeature);
                AllFeatures.Add(refenceLineFeature);
                CurrentFeatures.Add(refenceLineFeature);
                CurrentFeature.Attributes.SetAttributte("Type", ParameterType.STRINGTYPE, "DiagonalMeasurement");
                refenceLineFeature.Attributes.SetAttributte("Type", ParameterType.STRINGTYPE, "DiagonalMeasurement");                
                // Clearing CurrentFeature ends this drawing; OnDiagonalDrawn then places the label
                // at the event's last point.
                CurrentFeature = null;
                refenceLineFeature = null;
                OnDiagonalDrawn(args.LastPoint);
            }
            else
            {
                // args.LastPoint is in pixel space, so it is converted to screen coordinates
                // before being stored as the anchor.
                XY pixel = Map.MapMode.TransformFromPixelPointToScreen(args.LastPoint);
                var screenPoint = new System.Drawing.Point((int)pixel.X, (int)pixel.Y);
                _lastPoint = screenPoint;
                UpdateAngleVerticalDirection(_lastPoint.X, _lastPoint.Y);
            }
        }
        #endregion

        #region Map EventHandling
        private void OnOrientationChanged(object sender, OrientationEventArgs e)
        {
            // Drawn features are deleted on every orientation change, and on every view change
            // below.
            DeleteFeatures();
        }

        private void OnViewChanged(object sender, ViewEventArgs e)
        {
            DeleteFeatures();
        }
        #endregion

        #region private Methods

        /// <summary>
        /// Available only in the discrete view with any orientation other than Ortho.
        /// </summary>
        internal override bool IsToolAvailable()
        {
            return Map.View == ViewType.Discrete && Map.Orientation != OrientationType.Ortho;
        }

        /// <summary>
        /// Once the line has more than two vertices, the pointer position is replaced by
        /// BlockPoint's constrained position; earlier clicks pass through unchanged. Mouse moves
        /// use the same rule, so moves and clicks snap alike.
        /// </summary>
        internal override System.Drawing.Point GetMapClickPoint(MapMouseEventArgs e)
        {
            LineString currentLineString = null;
            if (CurrentFeature != null)
            {
                currentLineString = CurrentFeature.Geometry as LineString;
            }
            System.Drawing.Point mapPoint = e.Location;
            if (currentLineString != null && currentLineString.Vertices.Count > 2)
            {
                mapPoint = BlockPoint(e.Location.X, e.Location.Y);                
            }
            return mapPoint;
        }

        internal override System.Drawing.Point GetMapMovePoint(MapMouseEventArgs e)
        {
            return GetMapClickPoint(e);
        }

        /// <summary>
        /// Converts the screen point back to pixel space and asks the image info for the vertical
        /// direction at its oblique coordinates; a NaN result is replaced by 0.
        /// </summary>
        private void UpdateAngleVerticalDirection(int x, int y)
        {
            var scrPoint = new System.Drawing.Point(x, y);
            Mivolor.Controls.Geometries.Point pixelPoint = Map.MapMode.TransformFromScreenToPixelPoint(scrPoint);
           _angleVerticalDirection = Map.DiscreteImageInfo.CalculateHeightMeasuringAngle(pixelPoint.ObliqueX, pixelPoint.ObliqueY);
           if (double.IsNaN(_angleVerticalDirection))
           {
               _angleVerticalDirection = 0;
           }
        }

        private System.Drawing.Point BlockPoint(int x, int y)
        {
            var currentliPoint = new System.Drawing.Point(x, y);
            // Only X changes, so the point slides along the line through _lastPoint at
            // _angleVerticalDirection. Example: anchor (100, 200), angle π/4, pointer y 150 gives
            // x = 100 + (-50 / 1) = 50. With an angle of 0, Math.Tan is 0, the division gives
            // infinity or NaN, and X is left at the pointer position.
            double offsetX = (y - _lastPoint.Y) / Math.Tan(_angleVerticalDirection);
            if (!double.IsNaN(offsetX) && !double.IsInfinity(offsetX))
            {
                // Convert.ToInt32 rounds the offset to the nearest integer, sending halves to the
                // even neighbour.
                currentliPoint.X = _lastPoint.X + Convert.ToInt32(offsetX);
            }
            return currentliPoint;
        }

        /// <summary>
        /// Adds the length label as a text feature and notifies listeners with a completed
        /// measurement. It then clears CurrentFeatures and returns the tool to Start for the next
        /// measurement.
        /// </summary>
        private void OnDiagonalDrawn(Mivolor.Controls.Geometries.Point lastPoint)
        {
            double length = GetDiagonalLength();
            var lineTextGeometry = new GeographicText(lastPoint, SystemOfUnits.GetLengthAsString(length));
            var textFeature = new Feature(lineTextGeometry);
            VectorLayer.AddFeature(textFeature);
            CurrentFeatures.Add(textFeature);
            AllFeatures.Add(textFeature);
            if (OnDiagonalMeasured != null)
            {
                OnDiagonalMeasured(this, new SingleValueMeasuredEventArgs(length, Map, true));
            }

            CurrentFeatures.Clear();
            OnToolStateChanged(ToolStates.Start);
        }

        private double GetDiagonalLength()
        {
            // Pythagoras on the two legs: a horizontal length of 30 and a height of 40 give 50.
            double diagonalLength = Math.Sqrt(_height*_height + _length*_length);
            return diagonalLength;
        }

        #endregion

        /// <summary>
        /// Recreates a finished measurement's features in this tool's layer, but only when the
        /// measurement is complete and this view supports the tool. Line strings and text features
        /// are copied and other geometry types are skipped; bounds update and repaint happen once
        /// after the loop.
        /// </summary>
        public override void CopyFeatures(List<Feature> features, SingleValueMeasuredEventArgs e)
        {
            if (!e.IsMeasurementComplete || !IsToolAvailable())
            {
                return;
            }

            for (int i = 0; i < features.Count; i++) 
            {
                Feature copyFeature = features[i];
                if (copyFeature.Geometry is LineString)
                {
                    CopyLineString(copyFeature);
                }
                else if (copyFeature.Geometry is GeographicText)
                {
                    var textGeometry = copyFeature.Geometry as GeographicText;
                    // The new label takes its position and oblique coordinates through Point's
                    // copy constructor; Rotation is not passed, so it starts at 0.
                    var newTextGeomtry = new GeographicText(textGeometry, textGeometry.Text);
                    var feature = new Feature(newTextGeomtry);
                    VectorLayer.AddFeature(feature);
                    AllFeatures.Add(feature);
                }
            }
            VectorLayer.UpdateBounds();
            VectorLayer.EmitRequestRepaint();
        }
        
        /// <summary>
        /// Builds a new line from copies of the source vertices and reuses the source pens when
        /// there are any. It gives the line an FID one above the layer's current maximum before
        /// adding it.
        /// </summary>
        private void CopyLineString(Feature copyLinestring)
        {
            var newLinestring = new LineString();
            var feature = new Feature(newLinestring);
            if (copyLinestring.Pens != null && copyLinestring.Pens.Count > 0)
            {
                feature.Pens = copyLinestring.Pens;
            }
            foreach (var pointitem in (copyLinestring.Geometry as LineString).Vertices)
            {
                var newP = new Mivolor.Controls.Geometries.Point(pointitem);
                newLinestring.Vertices.Add(newP);
            }
            newLinestring.UpdateBounds();
            newLinestring.UpdateCentroid(true, true);


            if (VectorLayer.Collection.Count > 0)
            {
                int FIDValue = VectorLayer.Collection.Max(l => l.Geometry.FID);
                feature.Geometry.FID = FIDValue + 1;
            }

            VectorLayer.AddFeature(feature);
            AllFeatures.Add(feature);

        }
    }
}

/*
 * Measures a diagonal on a discrete oblique image by combining a base length with a vertical
 * height over a three-vertex line string. The first two vertices give a Mercator length. The
 * screen point and angle saved by the last click before the third let GetMapClickPoint snap later
 * points onto the image's vertical direction. When the third vertex arrives, the handler takes the
 * height from the map's image info, draws a reference line from the first to the third vertex,
 * labels the hypotenuse and raises OnDiagonalMeasured. Any view or orientation change deletes the
 * drawn features.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;

using Mivolor.Controls.Geometries;
using Point = Mivolor.Controls.Geometries.Point;

namespace Mivolor.Controls
{
    /// <summary>
    /// _lastPoint and _angleVerticalDirection are written on clicks before the third and read by
    /// BlockPoint. _length and _height are written when the third vertex arrives and are combined
    /// by GetDiagonalLength.
    /// </summary>
    public class DiagonalMapButton : DrawLineStringMapButton
    {     
        /// <summary>
        /// Last valid point.
        /// </summary>
        private System.Drawing.Point _lastPoint;

        /// <summary>
        /// Angle of vertical direction in which to move the third point.
        /// </summary>
        private double _angleVerticalDirection;

        /// <summary>
        /// Height.
        /// </summary>
        private double _height;

        /// <summary>
        /// Length.
        /// </summary>
        private double _length;


        #region Events
        /// <summary>
        /// Event SingleValueMeasuredEventHandler.
        /// </summary>
        public event SingleValueMeasuredEventHandler OnDiagonalMeasured;
        #endregion Events


        #region Public variables
        /// <summary>
        /// Measurement unit.
        /// </summary>
        public SystemOfUnits SystemOfUnits = SystemOfUnits.MetricSystem;
        #endregion Public variables

        
        #region Ctors
        /// <summary>
        /// Ctors new instance of DiagonalMapButton.
        /// </summary>
        /// <param name="map"></param>
        public DiagonalMapButton(Map map)
            : base(map, false)
        {
            ToolType = ToolTypes.DiagonalMapButton;

            // Every DrawLineStringEvent from the base tool reaches the handler below, which uses
            // the vertex count to choose between recording the snap anchor and finishing the
            // measurement.
            DrawLineStringEvent += new DrawLineStringEventHandler(DiagonalMapButton_DrawLineStringEvent);

            // Both the public and the internal view and orientation events are wired to the same
            // handlers, so a change from either source clears the measurement features.
            Map.ViewChanged += new ViewChangedEventHandler(OnViewChanged);
            Map.InternalViewChanged += new ViewChangedEventHandler(OnViewChanged);

            Map.OrientationChanged += new OrientationChangedEventHandler(OnOrientationChanged);
            Map.InternalOrientationChanged += new OrientationChangedEventHandler(OnOrientationChanged);
        }
        #endregion Ctors


        #region Methods public
        /// <summary>
        /// Cursor.
        /// </summary>
        public override System.Windows.Forms.Cursor MapCursor
        {
            get
            {
                // The cross cursor needs a map, an enabled vector layer and an available tool, the
                // same test OnToolStateChanged uses; otherwise the No cursor is shown.
                if (Map != null && VectorLayer != null && VectorLayer.Enabled && IsToolAvailable())
                {
                    return System.Windows.Forms.Cursors.Cross;
                }

                return System.Windows.Forms.Cursors.No;
            }
        }

        /// <summary>
        /// Invalidate current operation like drawing and measuring.
        /// </summary>
        public override void InvalidateCurrentOperation()
        {
            base.InvalidateCurrentOperation();
        }

        /// <summary>
        /// Unregister all events.
        /// </summary>
        public override void UnregisterMap()
        {
            // Removes the four map handlers added in the constructor; a new delegate on the same
            // target and method compares equal to the original, so it detaches it.
            Map.ViewChanged -= new ViewChangedEventHandler(OnViewChanged);
            Map.InternalViewChanged -= new ViewChangedEventHandler(OnViewChanged);
            Map.OrientationChanged -= new OrientationChangedEventHandler(OnOrientationChanged);
            Map.InternalOrientationChanged -= new OrientationChangedEventHandler(OnOrientationChanged);
        }
        #endregion Methods public

        #region Methods protected
        /// <summary>
        /// OnToolStateChanged event.
        /// </summary>
        /// <param name="state"></param>
        protected override void OnToolStateChanged(ToolStates state)
        {
            // State changes reach the map only while the tool is usable, so listeners hear nothing
            // from an unavailable tool.
            if (Map != null && VectorLayer != null && VectorLayer.Enabled && IsToolAvailable())
            {
                Map.OnToolStateChanged(new ToolStateChangedArgs(ToolType, state));
            }
        }  
        #endregion Methods protected


        #region Variables
        /// <summary>
        /// Gets or sets pen collection which defines how reference line will be drawed.
        /// </summary>
        public List<Pen> ReferenceLinePen
        {
            get;
            set;
        }
        #endregion Variables

        #region Methods private
        /// <summary>
        /// DrawLineString event.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        private void DiagonalMapButton_DrawLineStringEvent(object sender, DrawLineStringEventArgs args)
        {
            LineString lineString = CurrentFeature.Geometry as LineString;
            // More than two vertices means the third point is in. With fewer, the click only
            // records the anchor and angle for vertical snapping.
            if (lineString.Vertices.Count > 2)
            {
                // Kreiranje linije izmedju prve dve tacke i merenje duzine
                List<Point> vertices = new List<Point>();
                vertices.Add(lineString.Vertices[0]);
                vertices.Add(lineString.Vertices[1]);

                // The base length is the Mercator length of the first segment alone. The height
                // that follows comes from the image info, using the oblique coordinates of the
                // second and third vertices.
                LineString referenceLineString = new LineString(vertices);
                _length = referenceLineString.MercatorLength;

                // Merenje visine
                _height =Map.DiscreteImageInfo.CalculateHeight(lineString.Vertices[1].ObliqueX, lineString.Vertices[1].ObliqueY, lineString.Vertices[2].ObliqueX, lineString.Vertices[2].ObliqueY);
           
                // Kreiranje geometrije za prikazivanje
                vertices.RemoveAt(1);
                // With vertex 1 removed, the list holds the first and third vertices, so the
                // displayed reference line joins those two points.
                vertices.Add(lineString.Vertices[2]);
                referenceLineString = new LineString(vertices);

                Feature referenceLineStringFeature = new Feature(referenceLineString);

                // Pen
                if (ReferenceLinePen != null && ReferenceLinePen.Count > 0)
                {
                    // A non-empty configured pen list is shared as is; otherwise the reference
                    // line gets a single red pen.
                    referenceLineStringFeature.Pens = ReferenceLinePen;
                }
                else
                {
                    referenceLineStringFeature.Pens = new List<Pen>();
                    referenceLineStringFeature.Pens.Add(new Pen(Color.Red));
                }

                referenceLineString.UpdateBounds();
                referenceLineString.UpdateCentroid(true, true);

                if (VectorLayer.Collection.Count > 0)
                {
                    // The measured line gets an FID one above the largest in the layer; for
                    // example, existing FIDs 3 and 7 give 8. With an empty layer it keeps its
                    // current FID.
                    int maxFid = VectorLayer.Collection.Max(l => l.Geometry.FID);
                    CurrentFeature.Geometry.FID = maxFid + 1;
                }

                // The reference line is tracked in the layer, in AllFeatures and in
                // CurrentFeatures alike.
                VectorLayer.AddFeature(referenceLineStringFeature);
                AllFeatures.Add(referenceLineStringFeature);
                CurrentFeatures.Add(referenceLineStringFeature);

                // Both lines get the same Type attribute, which marks them as parts of one
                // diagonal measurement.
                CurrentFeature.Attributes.SetAttributte("Type", Vector.ParameterType.STRINGTYPE, "DiagonalMeasurement");
                referenceLineStringFeature.Attributes.SetAttributte("Type", Vector.ParameterType.STRINGTYPE, "DiagonalMeasurement");

                // Clearing CurrentFeature stops GetMapClickPoint from snapping any further points.
                CurrentFeature = null;
                referenceLineStringFeature = null;

                OnDiagonalDrawn(args.LastPoint);

            }
            else
            {
                // The pixel point is converted to screen coordinates and truncated to integers
                // (120.8 becomes 120). It becomes the anchor for BlockPoint and the place where
                // the vertical angle is sampled.
                XY point = Map.MapMode.TransformFromPixelPointToScreen(args.LastPoint);
                System.Drawing.Point providedPoint = new System.Drawing.Point((int)point.X, (int)point.Y);
                _lastPoint = providedPoint;
                UpdateAngleVerticalDirection(providedPoint.X, providedPoint.Y);
            }
        }

        /// <summary>
        /// OnOrientationChanged event.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnOrientationChanged(object sender, OrientationEventArgs e)
        {
            // Any orientation change discards the drawn features, as any view change does below.
            DeleteFeatures();
        }
       
        /// <summary>
        /// OnViewChanged event.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnViewChanged(object sender, ViewEventArgs e)
        {
            DeleteFeatures();
        }
        
        /// <summary>
        /// Checks availability of tool.
        /// </summary>
        /// <returns></returns>
        internal override bool IsToolAvailable()
        {
            // Only a discrete view with an orientation other than Ortho enables the tool. This
            // check gates the cursor, state reports and copying.
            return Map.View == ViewType.Discrete && 
                   Map.Orientation != OrientationType.Ortho ? true : false;
        }
        #endregion Methods private

        #region Advanced methods private
        /// <summary>
        /// Gets climbing mouse click point.
        /// </summary>
        /// <param name="e"></param>
        /// <returns></returns>
        internal override System.Drawing.Point GetMapClickPoint(MapMouseEventArgs e)
        {
            LineString currentLineString = null;
            if (CurrentFeature != null)
            {
                currentLineString = CurrentFeature.Geometry as LineString;
            }

            // The raw mouse location is returned unless a line string with more than two vertices
            // is in progress.
            System.Drawing.Point point = e.Location;

            // Stopiranje kretanja misa po prvoj liniji
            if (currentLineString != null && currentLineString.Vertices.Count > 2)
            {
                // Only X is replaced and the mouse's Y is kept, so the point slides along the
                // vertical direction through the anchor.
                point = BlockPoint(e.Location.X, e.Location.Y);
            }

            return point;
        }

        /// <summary>
        /// Gets climbing mouse move point.
        /// </summary>
        /// <param name="e"></param>
        /// <returns></returns>
        internal override System.Drawing.Point GetMapMovePoint(MapMouseEventArgs e)
        {
            // Moves use the same snapping, so the preview follows the constrained position.
            return GetMapClickPoint(e);
        }
        #endregion Advanced methods private


        #region Math methods private
        /// <summary>
        /// Calculate angle of tangens for line between clicked point and shifted point.
        /// </summary>
        /// <param name="x"></param>
        /// <param name="y"></param>
        private void UpdateAngleVerticalDirection(int x, int y)
        {
            System.Drawing.Point point = new System.Drawing.Point(x, y);
            // The screen anchor is turned back into a pixel point because the angle lookup takes
            // oblique X and Y.
            Point p = Map.MapMode.TransformFromScreenToPixelPoint(point);

            _angleVerticalDirection = Map.DiscreteImageInfo.CalculateHeightMeasuringAngle(p.ObliqueX, p.ObliqueY);

            // A NaN angle falls back to PI/2, which makes BlockPoint keep X fixed, giving a plain
            // screen vertical.
            if (double.IsNaN(_angleVerticalDirection))
            {
                _angleVerticalDirection = Math.PI / 2;
            }
        }

        /// <summary>
        ///  Calculates new point which moves only in the vertical direction.
        /// </summary>
        /// <param name="x"></param>
        /// <param name="y">The y coordinate of a clicked point.</param>
        private System.Drawing.Point BlockPoint(int x, int y)
        {
            System.Drawing.Point blockPoint = new System.Drawing.Point(x, y);
            // X is shifted by the vertical offset divided by the tangent of the angle. For
            // example, anchor (100, 200), angle PI/4 and mouse Y 180 give X = 100 + (-20 / 1) =
            // 80. At PI/2 the tangent is huge, the offset rounds to 0 and X stays 100.
            blockPoint.X = _lastPoint.X + Convert.ToInt32((y - _lastPoint.Y) / Math.Tan(_angleVerticalDirection));

            return blockPoint;
        }

        
        /// <summary>
        /// On diagonal drawn.
        /// </summary>
        /// <param name="lastPoint"></param>
        private void OnDiagonalDrawn(Point lastPoint)
        {
            double measuredDiagonalValue = 0;
            // The value is the hypotenuse of the stored base length and height.
            measuredDiagonalValue = GetDiagonalLength();

            // The value is formatted in the chosen SystemOfUnits and added as a text feature at
            // the given point.
            GeographicText text = new GeographicText(lastPoint, SystemOfUnits.GetLengthAsString(measuredDiagonalValue));
            Feature feature = new Feature(text);
            VectorLayer.AddFeature(feature);
            CurrentFeatures.Add(feature);
            AllFeatures.Add(feature);

            if (OnDiagonalMeasured != null)
            {
                // Listeners receive the value with the measurement marked complete, which is the
                // flag CopyFeatures requires.
                OnDiagonalMeasured(this, new SingleValueMeasuredEventArgs(measuredDiagonalValue, Map, true));
            }

            // After the event, CurrentFeatures is emptied, so the finished features stay in the
            // layer and in AllFeatures but are no longer current. The tool then reports Start.
            CurrentFeatures.Clear();
            OnToolStateChanged(ToolStates.Start);
        }

        /// <summary>
        /// Get diagonal length calculated with Pitagora theorem.
        /// </summary>
        /// <returns></returns>
        private double GetDiagonalLength()
        {
            // For example, a height of 3 and a length of 4 give 5.
            return Math.Sqrt(_height * _height + _length * _length);
        }
        #endregion Math methods private


        #region Copy features
        /// <summary>
        /// Copy features from features collection.
        /// </summary>
        /// <param name="features"></param>
        /// <param name="e"></param>
        public override void CopyFeatures(List<Feature> features, SingleValueMeasuredEventArgs e)
        {
            // Copying happens only for a completed measurement while the tool is available;
            // otherwise nothing is added.
            if (!e.IsMeasurementComplete || !IsToolAvailable())
            {
                return;
            }

            for (int i = 0; i < features.Count; i++)
            {
                Feature feature = features[i];
                
                // Line strings and text labels are copied; other geometry types in the list are
                // ignored.
                if (feature.Geometry is LineString)
                {
                    CopyLineString(feature);
                }
                else if (feature.Geometry is GeographicText)
                {
                    GeographicText text = feature.Geometry as GeographicText;
                    // Copied labels go into the layer and AllFeatures but not into
                    // CurrentFeatures.
                    GeographicText newText = new GeographicText(text, text.Text);
                    Feature newTextfeature = new Feature(newText);
                    VectorLayer.AddFeature(newTextfeature);
                    AllFeatures.Add(newTextfeature);
                }
            }

            // Bounds are refreshed once after all copies, and then a repaint is requested.
            VectorLayer.UpdateBounds();
            VectorLayer.EmitRequestRepaint();
        }


        /// <summary>
        /// Copy LineString from Feature collection.
        /// </summary>
        /// <param name="copyLinestring"></param>
        private void CopyLineString(Feature copyLinestring)
        {
            LineString newLs = new LineString();
            Feature newLsf = new Feature(newLs);

            if (copyLinestring.Pens != null && copyLinestring.Pens.Count > 0)
            {
                // The source pen list is reused, not duplicated; the Pens setter rebuilds the new
                // feature's advanced pens from it.
                newLsf.Pens = copyLinestring.Pens;
            }

            foreach (Point p in (copyLinestring.Geometry as LineString).Vertices)
            {
                Point newP = new Point(p);
                newLs.Vertices.Add(newP);
            }

            // Bounds and centroid are refreshed before the FID lookup and insertion.
            newLs.UpdateBounds();
            newLs.UpdateCentroid(true, true);

            if (VectorLayer.Collection.Count > 0)
            {
                // The FID is computed before AddFeature, so the new line gets one above the
                // current maximum; with an empty layer it keeps its default FID.
                int maxFid = VectorLayer.Collection.Max(l => l.Geometry.FID);
                newLsf.Geometry.FID = maxFid + 1;
            }

            VectorLayer.AddFeature(newLsf);
            AllFeatures.Add(newLsf);
        }  
        #endregion Copy features
    }
}

/*
 * Measures a polyline's length along the terrain while the user draws it. Each new vertex adds the
 * ground length of the latest segment to a running total and places a text label showing that
 * total at the point. On the final point, the total is reported through OnLengthMeasured and then
 * reset. Each segment's length is found by sampling evenly spaced points along it, looking up
 * their elevations, and summing the slope distances between neighbouring samples.
 */
using System;
using System.Collections.Generic;
using Mivolor.Controls.Geometries;
using Mivolor.Controls.Vector;

namespace Fentafen.Mivolor.Controls
{
    public class GroundLengthMapButton : DrawLineStringMapButton
    {
        /// <summary>
        /// Used to format the running total for the labels and the feature's Value attribute.
        /// </summary>
        public SystemOfUnits SystemOfUnits = SystemOfUnits.MetricSystem;
        #region Events

        /// <summary>
        /// Represents the delegate function that handles the OnLengthMeasured event.
        /// </summary>
        public event SingleValueMeasuredEventHandler OnLengthMeasured;
        #endregion
        /// <summary>
        /// Running ground length of the segments drawn so far; it is zeroed on the final point and
        /// by InvalidateCurrentOperation.
        /// </summary>
        private double length;

        /// <summary>
        /// Initializes a new <see cref="GroundLengthMapButton"/> instance.
        /// </summary>
        /// <param name="map">The given map.</param>
        public GroundLengthMapButton(Map map)
            :base(map)
        {
            // The drawing logic lives in the base class, which raises this event once per added
            // point.
            DrawLineStringEvent +=OnLineStringDrawn;
        }

        /// <summary>
        /// Invalidates the current operation.
        /// </summary>
        public override void InvalidateCurrentOperation()
        {
            base.InvalidateCurrentOperation();
            // Without this reset, a cancelled measurement would carry its partial total into the
            // next one.
            length = 0;
        }

        private void OnLineStringDrawn(Object sender, DrawLineStringEventArgs e)
        {
            int vertexCount = (CurrentFeature.Geometry as LineString).Vertices.Count;
            // A single vertex forms no segment yet, so nothing is measured or labelled.
            if (vertexCount > 1)
            {
                // The final event reports the total already accumulated and skips the segment
                // calculation below.
                if (e.IsFinalPoint)
                {
                    if (OnLengthMeasured != null)
                    {
                        OnLengthMeasured(this, new SingleValueMeasuredEventArgs(length, Map, e.IsFinalPoint));
                    }

                    length = 0;
                    e.Feature.Attributes.SetAttributte("Type", ParameterType.STRINGTYPE, "GroundLengthMeasurement");
                    return;
                }
                // Only the newest segment, between the last two vertices, is measured and added,
                // so earlier segments are never recomputed.
                length = length + CalculateGroundLength((CurrentFeature.Geometry as LineString).Vertices[vertexCount - 1], (CurrentFeature.Geometry as LineString).Vertices[vertexCount - 2]);
                // Each label shows the cumulative total rather than the segment length, and it is
                // also tracked in the feature lists.
                Feature lengthText = new Feature(new GeographicText(e.LastPoint, SystemOfUnits.GetLengthAsString(length)));
                e.Feature.Attributes.SetAttributte("Value", ParameterType.STRINGTYPE, SystemOfUnits.GetLengthAsString(length) + " (ground line)");
                VectorLayer.AddFeature(lengthText);
                CurrentFeatures.Add(lengthText);
                AllFeatures.Add(lengthText);
            }
        }

        private double CalculateGroundLength(Point startPoint, Point endPoint)
        {
            double totalLength = 0;
            List<double> elevationAtPoints = new List<double>();
            // The elevation list is filled in step with the returned points, so index i refers to
            // the same sample in both lists.
            List<Point> points = CalculatePointsIntheMiddle(startPoint, endPoint, elevationAtPoints);
            for (int i = 0; i < points.Count - 1; i++)
            {
                List<Point> calculationPoints = new List<Point> { points[i], points[i + 1] };
                LineString calculationLineString = new LineString(calculationPoints);
                double horizontalLength = calculationLineString.MercatorLength;
                double verticalLength = System.Math.Abs(elevationAtPoints[i] - elevationAtPoints[i + 1]);
                // Each sub-segment counts as the hypotenuse of its horizontal Mercator length and
                // its elevation change; for example, 30 across and 40 up adds 50.
                totalLength = totalLength + (System.Math.Sqrt(horizontalLength * horizontalLength + verticalLength * verticalLength));
            }
            return totalLength;
        }

        private List<Point> CalculatePointsIntheMiddle(Point startPoint, Point endPoint, List<double> elevationAtPoints)
        {
            const int segments = 10;
            List<Point> points = new List<Point>();
            // The inclusive bound gives 11 points, including both endpoints, so there are 10
            // sub-segments. Because i is a double, i / segments is a fraction; i = 5 gives the
            // midpoint.
            for (double i = 0; i <= segments; i++)
            {
                double pointX = startPoint.X + (i / segments * (endPoint.X - startPoint.X));
                double pointY = startPoint.Y + (i / segments * (endPoint.Y - startPoint.Y));
                Point extraPoint = new Point(pointX, pointY);
                points.Add(extraPoint);
                elevationAtPoints.Add(CalculateElevationAtPoint(extraPoint));
            }
            return points;
        }

        private double CalculateElevationAtPoint(Point point)
        {
            // When there is no DataLoader, every elevation stays 0, so the ground length equals
            // the plain horizontal Mercator length.
            double elevation=0.0;
            if (Map.DataLoader != null)
            {
                Map.DataLoader.CalculateElevation(ref elevation, point.X, point.Y, Map.Projection.Name);
            }
            return elevation;
        }

        private double CalculateGroundMeasurementLength()
        {
            double totalLength = 0;
            if ((CurrentFeature.Geometry as LineString).Vertices.Count > 1)
            {
                int count = (CurrentFeature.Geometry as LineString).Vertices.Count-1;
                for (int i = 0; i < count; i++)
                {
                    totalLength=totalLength + CalculateGroundLength((CurrentFeature.Geometry as LineString).Vertices[i], (CurrentFeature.Geometry as LineString).Vertices[i + 1]);
                }
             }
            return totalLength;
        }
    }
}

using System;

using Mivolor.Controls.Geometries;
using Mivolor.Controls.Projections;

namespace Fentafen.Mivolor.Controls
{
    /// <summary>
    /// Map button used for measuring the bearing between
    /// two points that are measured interactively in
    /// the map display.
    /// </summary>
    public class BearingMapButton : DrawLineStringMapButton
    {
        #region Instances and Properties

        /// <summary>
        /// Units used to format the bearing label text.
        /// </summary>
        public SystemOfUnits SystemOfUnits = SystemOfUnits.MetricSystem;
     
        #endregion

        #region Constructors

        /// <summary>
        /// Creates a new BearingMapButton with the given map.
        /// </summary>
        /// <param name="map">Map to measure on.</param>
        public BearingMapButton(Map map)
            : base(map)
        {
            // Connect an event handler for ending a draw of a linestring
            DrawLineStringEvent += new DrawLineStringEventHandler(OnLineStringDrawn);
        }
        #endregion

        #region Events

        /// <summary>
        /// Attaches a measurement value text to the
        /// line and raises the OnBearingMeasured event.
        /// </summary>
        /// <param name="sender">Sender of event.</param>
        /// <param name="e">Event data.</param>
        private void OnLineStringDrawn(object sender, DrawLineStringEventArgs e)
        {
            // Get start and end points of linestring
            LineString myLineString = e.Feature.Geometry as LineString;
            // Only the first two vertices are used, so the drawn line needs at least two; they are
            // converted from spherical Mercator to latitude and longitude in degrees.
            XY startPoint = ProjectionOsr.SphericalMercator.ToLatLon(myLineString.Vertices[0].XY);
            XY endPoint = ProjectionOsr.SphericalMercator.ToLatLon(myLineString.Vertices[1].XY);
            // X is longitude and Y is latitude; the trigonometry below needs radians.
            startPoint.X *= Math.PI / 180.0;
            startPoint.Y *= Math.PI / 180.0;
            endPoint.X *= Math.PI / 180.0;
            endPoint.Y *= Math.PI / 180.0;

            // Calculate Y and X for bearing calculation
            double y = System.Math.Sin(endPoint.X - startPoint.X) * System.Math.Cos(endPoint.Y);
            // Initial great-circle bearing on a sphere: atan2 of sin dLon times cos lat2, over cos
            // lat1 times sin lat2 minus sin lat1 times cos lat2 times cos dLon.
            double x = System.Math.Cos(startPoint.Y) * (System.Math.Sin(endPoint.Y)) -
                      (System.Math.Sin(startPoint.Y) * System.Math.Cos(endPoint.Y) * System.Math.Cos(endPoint.X - startPoint.X));
            
            // Calculate angle (in radians)
            double radianAngle = System.Math.Atan2(y, x);
            double bearing = radianAngle * 360.0 / (Math.PI * 2.0);
            // Atan2 gives -180 to 180 degrees; this maps it to 0 up to 360, so -90 becomes 270.
            bearing = (bearing + 360) % 360;

            // Create the new feature as a text
            Feature newFeature = new Feature(new GeographicText(e.LastPoint, SystemOfUnits.GetAngleAsString(bearing)));

            // Add to layers
            this.VectorLayer.AddFeature(newFeature);
            CurrentFeatures.Add(newFeature);
            AllFeatures.Add(newFeature);

            // Raise the event
            if(OnBearingMeasured != null) OnBearingMeasured(this, new SingleValueMeasuredEventArgs(bearing, this.Map, true));
            
            // Update final point of draw event
            e.IsFinalPoint = true;
            e.Feature.Attributes.SetAttributte("Type", global::Mivolor.Controls.Vector.ParameterType.STRINGTYPE, "BearingMeasurement");
            CurrentFeatures.Clear();
        }

        public event SingleValueMeasuredEventHandler OnBearingMeasured;

        #endregion
    }
}

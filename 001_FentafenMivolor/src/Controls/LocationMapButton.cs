/*
 * Extends the point-drawing button so each drawn point gets a text label in the vector layer with
 * its longitude, latitude and map coordinates, then raises LocationMeasured with the point's X and
 * Y.
 */
using System.Windows.Forms;
using System.Drawing;
using Mivolor.Controls.Geometries;

using Mivolor.Controls.Vector;

namespace Fentafen.Mivolor.Controls
{ 
    public class LocationMapButton : DrawPointMapButton
    {
        #region Events

        /// <summary>
        /// Occurs when the LocationPointer button is pressed and a Point has been clicked.
        /// </summary>
        public event PointMeasuredEventHandler LocationMeasured;
        #endregion

        #region Members

        public SystemOfUnits SystemOfUnits = SystemOfUnits.MetricSystem;

        #endregion

        public LocationMapButton(Map map) : base(map)
        {
            this.DrawPointEvent += OnLocationMeasured;
        }

        private void OnLocationMeasured(object sender, DrawPointEventArgs e)
        {
            global::Mivolor.Controls.Geometries.Point point = e.Point;

            // Null points are ignored: no label is added and no event is raised.
            if (point != null)
            {
                this.VectorLayer.AddFeature(new Feature(new GeographicText(point, GetLocationString(point))));
                if (LocationMeasured != null)
                {
                    LocationMeasured(this, new PointMeasuredEventArgs(point.X,point.Y, this.Map));
                }
            }
        }

        private string GetLocationString(global::Mivolor.Controls.Geometries.Point point)
        {
            // The point's XY is read as spherical mercator and converted to lat/lon; the result's
            // X is longitude and Y latitude, matching the labels in the format string.
            XY xy = ProjectionOsr.SphericalMercator.ToLatLon(point.XY);
            return string.Format("Lon: {0}\nLat: {1}\nX: {2}\nY: {3}", xy.X, xy.Y, point.X, point.Y);
        }
    }

}

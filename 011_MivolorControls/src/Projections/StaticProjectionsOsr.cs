/*
 * Holds one ProjectionOsr built from a PROJ transverse Mercator definition on the Bessel ellipsoid
 * with a datum shift. It returns that projection either directly or as the only entry of a new
 * list.
 */
using System.Collections.Generic;

namespace Mivolor.Controls.Projections
{
    public class StaticProjectionsOsr
    {
        private ProjectionOsr serbianProjection = new ProjectionOsr("+proj=tmerc +ellps=bessel +lon_0=21 +x_0=7500000 +lat_0=0 +y_0=0 +k=0.9999 +towgs84=532.33167,205.88392,466.83623,5.30312,1.73954,-14.20897,2.58443 +units=m +no_defs", "Serbia National Coordinate System",96780);
        public ProjectionOsr SerbianProjection
        {
            get { return serbianProjection; }
        }

        public List<ProjectionOsr> getStaticProjectionList()
        {
            return new List<ProjectionOsr>() { SerbianProjection };
        }
    }

}

/*
 * Checks the program's coordinate systems against formulas computed independently inside the test
 * class: spherical Mercator from the sphere radius, and UTM from a transverse Mercator series.
 * Projections are built from EPSG codes through the UTM helper, from PROJ.4 strings, from .prj WKT
 * text, and from SRIDReader's lists, which are fed by CSV files placed in a fresh GDAL_DATA
 * folder. Two tests change process-wide state, the trace listeners and the GDAL_DATA option, and
 * each undoes its change in a finally block so later tests are unaffected.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Fentafen.Mivolor;
using Mivolor.Controls;
using Mivolor.Controls.Projections;
using Xunit;

namespace Mivolor.Tests
{
    /// <summary>
    /// Coordinate systems as the program builds them (ProjectionOsr from an EPSG code, a PROJ.4
    /// string or a .prj file, SRIDReader's lists) and points converted between them, checked
    /// against the map formulas: spherical Mercator and the UTM transverse Mercator series.
    /// </summary>
    public class ProjectionTests
    {
        /// <summary>
        /// Madrid in degrees. Longitude -3.7 falls in UTM zone 30, since floor((-3.7 + 180) / 6) +
        /// 1 = 30, and that zone's central meridian is -3.
        /// </summary>
        const double Lon = -3.7038, Lat = 40.4168;
        /// <summary>
        /// WGS 84 equatorial radius in metres. It serves both as the Mercator sphere radius and as
        /// the ellipsoid's semi-major axis in Utm.
        /// </summary>
        const double R = 6378137;

        /// <summary>
        /// Arc length along the equator. For Lon this gives about -412,300 m.
        /// </summary>
        static double MercX(double lon) { return R * lon * Math.PI / 180; }

        /// <summary>
        /// R·ln(tan(π/4 + φ/2)); lat·π/360 is φ/2 in radians.
        /// </summary>
        static double MercY(double lat) { return R * Math.Log(Math.Tan(Math.PI / 4 + lat * Math.PI / 360)); }

        /// <summary>UTM easting and northing on WGS 84 by Krüger's series to n³.</summary>
        static double[] Utm(double lon, double lat, double lon0)
        {
            // n = f/(2 − f) is the third flattening, about 0.00168; k0 is the UTM central scale
            // factor.
            double f = 1 / 298.257223563, n = f / (2 - f), k0 = 0.9996;
            // Rectifying radius: the semi-major axis divided by (1 + n), times 1 + n²/4 + n⁴/64.
            double a = R / (1 + n) * (1 + n * n / 4 + n * n * n * n / 64);
            // Forward α coefficients; alpha[0] multiplies the 2ξ terms and alpha[2] the 6ξ terms.
            double[] alpha = { n / 2 - 2 * n * n / 3 + 5 * n * n * n / 16, 13 * n * n / 48 - 3 * n * n * n / 5, 61 * n * n * n / 240 };
            // dl is the longitude from the central meridian, in radians. c = 2√n/(1 + n) equals
            // the ellipsoid's first eccentricity, because e² = 4n/(1 + n)².
            double phi = lat * Math.PI / 180, dl = (lon - lon0) * Math.PI / 180, c = 2 * Math.Sqrt(n) / (1 + n);
            // Tangent of the conformal latitude.
            double t = Math.Sinh(Atanh(Math.Sin(phi)) - c * Atanh(c * Math.Sin(phi)));
            // Spherical transverse Mercator coordinates, before the ellipsoidal corrections are
            // added.
            double xi = Math.Atan(t / Math.Cos(dl)), eta = Atanh(Math.Sin(dl) / Math.Sqrt(1 + t * t));
            double e = eta, nn = xi;
            for (int j = 1; j <= 3; j++)
            {
                e += alpha[j - 1] * Math.Cos(2 * j * xi) * Math.Sinh(2 * j * eta);
                nn += alpha[j - 1] * Math.Sin(2 * j * xi) * Math.Cosh(2 * j * eta);
            }
            // Scales by k0·A, then adds the 500 km false easting and, south of the equator, the
            // 10,000 km false northing.
            return new[] { 500000 + k0 * a * e, (lat < 0 ? 10000000 : 0) + k0 * a * nn };
        }

        /// <summary>
        /// Finite only for |x| &lt; 1, so points must stay off the poles and less than 90° from the
        /// central meridian.
        /// </summary>
        static double Atanh(double x) { return 0.5 * Math.Log((1 + x) / (1 - x)); }

        [Fact]
        public void Wgs84ToSphericalMercatorAndBack()
        {
            XY merc = ProjectionOsr.WGS84LatLon.To(ProjectionOsr.SphericalMercator, new XY(Lon, Lat));
            // Three decimals is one millimetre.
            Assert.Equal(MercX(Lon), merc.X, 3);
            Assert.Equal(MercY(Lat), merc.Y, 3);

            // The round trip must return to the original degrees within nine decimals.
            XY back = ProjectionOsr.SphericalMercator.ToLatLon(merc);
            Assert.Equal(Lon, back.X, 9);
            Assert.Equal(Lat, back.Y, 9);
            // The spherical Mercator preset names itself EPSG:3785, not 3857.
            Assert.Equal("EPSG:3785", ProjectionOsr.SphericalMercator.Name);
            Assert.Equal("EPSG:4326", ProjectionOsr.WGS84LatLon.Name);
        }

        [Fact]
        public void UtmZoneAndHemisphereFromLongitudeAndLatitude()
        {
            // Zone 30 and a northern latitude give the code 32600 + 30.
            ProjectionOsr madrid = ProjectionOsr.UTM(Lon, Lat);
            Assert.Equal(32630, madrid.EPSG);
            Assert.Equal("WGS 84 / UTM zone 30N", madrid.HumanName);
            double[] expected = Utm(Lon, Lat, -3);
            XY utm = madrid.FromLatLon(new XY(Lon, Lat));
            Assert.Equal(expected[0], utm.X, 2);
            Assert.Equal(expected[1], utm.Y, 2);

            // From spherical Mercator straight into the zone.
            double[] converted = new ProjectionConverter(ProjectionOsr.SphericalMercator, madrid).convert(new[] { MercX(Lon), MercY(Lat) });
            // convert takes and returns an array of x and y. The exact Mercator point has to reach
            // the same zone 30 reference, to the centimetre.
            Assert.Equal(expected[0], converted[0], 2);
            Assert.Equal(expected[1], converted[1], 2);

            // South of the equator: zone 56 south, northings from 10,000 km.
            ProjectionOsr sydney = ProjectionOsr.UTM(151.2093, -33.8688);
            // 151.2° E lies in zone 56, whose central meridian is 153. A southern latitude gives
            // 32700 + 56.
            Assert.Equal(32756, sydney.EPSG);
            XY south = sydney.FromLatLon(new XY(151.2093, -33.8688));
            expected = Utm(151.2093, -33.8688, 153);
            Assert.Equal(expected[0], south.X, 2);
            Assert.Equal(expected[1], south.Y, 2);
        }

        [Fact]
        public void Proj4StringProjection()
        {
            // The same central meridian and scale as UTM zone 30, written out by hand.
            const string tmerc = "+proj=tmerc +lat_0=0 +lon_0=-3 +k=0.9996 +x_0=500000 +y_0=0 +datum=WGS84 +units=m +no_defs";
            var projection = new ProjectionOsr(ProjectionOsr.DefType.PROJ4, tmerc);
            // A PROJ.4 definition gets no EPSG code, so -1 also appears in Name.
            Assert.Equal(-1, projection.EPSG);
            Assert.Equal("EPSG:-1", projection.Name);
            Assert.Equal(tmerc, projection.Proj4);
            Assert.Equal("Transverse Mercator", projection.ProjectionSystem);

            // With the same parameters, the result must match the zone 30 reference.
            XY utm = projection.FromLatLon(new XY(Lon, Lat));
            double[] expected = Utm(Lon, Lat, -3);
            Assert.Equal(expected[0], utm.X, 2);
            Assert.Equal(expected[1], utm.Y, 2);

            // Converting onward must land back on the closed Mercator formulas.
            XY merc = projection.To(ProjectionOsr.SphericalMercator, utm);
            Assert.Equal(MercX(Lon), merc.X, 2);
            Assert.Equal(MercY(Lat), merc.Y, 2);
        }

        [Fact]
        public void BadProj4StringIsReported()
        {
            // The listener is removed in finally, so a failed assertion still leaves the global
            // trace listeners as they were.
            var log = new LogListener();
            Trace.Listeners.Add(log);
            try
            {
                Assert.ThrowsAny<Exception>(() => new ProjectionOsr(ProjectionOsr.DefType.PROJ4, "+proj=nowhere +ellps=WGS84"));
                // The logged line must quote the input string in brackets. "nknown" matches either
                // capitalisation of the first letter.
                Assert.Contains(log.Lines, l => l.Contains("ERROR projection osr - prj/proj4 [+proj=nowhere +ellps=WGS84]") && l.Contains("nknown projection"));
            }
            finally
            {
                Trace.Listeners.Remove(log);
            }
        }

        [Fact]
        public void PrjFilesReadByPrjReaderAndProjectionOsr()
        {
            string dir = TestData.NewFolder();
            string utmPrj = Path.Combine(dir, "utm.prj");
            File.WriteAllText(utmPrj, "PROJCS[\"WGS_1984_UTM_Zone_30N\",GEOGCS[\"GCS_WGS_1984\",DATUM[\"D_WGS_1984\",SPHEROID[\"WGS_1984\",6378137.0,298.257223563]],PRIMEM[\"Greenwich\",0.0],UNIT[\"Degree\",0.0174532925199433]],PROJECTION[\"Transverse_Mercator\"],PARAMETER[\"False_Easting\",500000.0],PARAMETER[\"False_Northing\",0.0],PARAMETER[\"Central_Meridian\",-3.0],PARAMETER[\"Scale_Factor\",0.9996],PARAMETER[\"Latitude_Of_Origin\",0.0],UNIT[\"Meter\",1.0]]");

            var reader = new PRJReader(utmPrj);
            // GetParam follows a dotted path of element names with bracketed positions. PROJCS[2]
            // is the third item inside PROJCS, which here is the PROJECTION element.
            Assert.Equal("WGS_1984_UTM_Zone_30N", reader.GetParam("PROJCS[0]"));
            Assert.Equal("Transverse_Mercator", reader.GetParam("PROJCS[2].PROJECTION[0]"));
            Assert.True(reader.IsWGS84Datum());
            // Blanks after the last bracket end the file as well.
            File.AppendAllText(utmPrj, " \t");
            // A space and a tab after the final bracket must not change the parse.
            Assert.Equal("WGS_1984_UTM_Zone_30N", new PRJReader(utmPrj).GetParam("PROJCS[0]"));

            // A system that is neither web Mercator nor the British grid is marked -1.
            var utm = new ProjectionOsr(ProjectionOsr.DefType.PRJFILE, File.ReadAllText(utmPrj));
            // PRJFILE takes the WKT text itself, not a path. This UTM file gets -1 rather than
            // 32630, and its PROJCS name becomes HumanName.
            Assert.Equal(-1, utm.EPSG);
            Assert.Equal("WGS_1984_UTM_Zone_30N", utm.HumanName);
            Assert.Equal("Transverse Mercator", utm.ProjectionSystem);
            // Even without a code, the projection converts exactly like zone 30.
            double[] expected = Utm(Lon, Lat, -3);
            XY xy = utm.FromLatLon(new XY(Lon, Lat));
            Assert.Equal(expected[0], xy.X, 2);
            Assert.Equal(expected[1], xy.Y, 2);

            // ESRI's web Mercator and British grid files become EPSG 3785 and 27700.
            var web = new ProjectionOsr(ProjectionOsr.DefType.PRJFILE, "PROJCS[\"WGS_1984_Web_Mercator\",GEOGCS[\"GCS_WGS_1984_Major_Auxiliary_Sphere\",DATUM[\"D_WGS_1984_Major_Auxiliary_Sphere\",SPHEROID[\"WGS_1984_Major_Auxiliary_Sphere\",6378137.0,0.0]],PRIMEM[\"Greenwich\",0.0],UNIT[\"Degree\",0.0174532925199433]],PROJECTION[\"Mercator\"],PARAMETER[\"False_Easting\",0.0],PARAMETER[\"False_Northing\",0.0],PARAMETER[\"Central_Meridian\",0.0],PARAMETER[\"Standard_Parallel_1\",0.0],UNIT[\"Meter\",1.0]]");
            // The recognised web Mercator file takes on the preset's PROJ.4 string.
            Assert.Equal(3785, web.EPSG);
            Assert.Equal(ProjectionOsr.SphericalMercator.Proj4, web.Proj4);
            var grid = new ProjectionOsr(ProjectionOsr.DefType.PRJFILE, "PROJCS[\"British_National_Grid\",GEOGCS[\"GCS_OSGB_1936\",DATUM[\"D_OSGB_1936\",SPHEROID[\"Airy_1830\",6377563.396,299.3249646]],PRIMEM[\"Greenwich\",0.0],UNIT[\"Degree\",0.0174532925199433]],PROJECTION[\"Transverse_Mercator\"],PARAMETER[\"False_Easting\",400000.0],PARAMETER[\"False_Northing\",-100000.0],PARAMETER[\"Central_Meridian\",-2.0],PARAMETER[\"Scale_Factor\",0.9996012717],PARAMETER[\"Latitude_Of_Origin\",49.0],UNIT[\"Meter\",1.0]]");
            Assert.Equal(27700, grid.EPSG);
        }

        [Fact]
        public void SridReaderListsGdalDataFilesAndPresets()
        {
            // pcs.csv and gcs.csv each hold one row under a quoted header.
            string dir = TestData.NewFolder();
            File.WriteAllText(Path.Combine(dir, "pcs.csv"), "\"COORD_REF_SYS_CODE\",\"COORD_REF_SYS_NAME\"\n32630,WGS 84 / UTM zone 30N\n");
            File.WriteAllText(Path.Combine(dir, "gcs.csv"), "\"COORD_REF_SYS_CODE\",\"COORD_REF_SYS_NAME\"\n4326,WGS 84\n");
            // SRIDReader is looked up by name in the program's assembly; call invokes one of its
            // public static methods.
            Type srid = typeof(ProjectionOsr).Assembly.GetType("Mivolor.Controls.SRIDReader");
            Func<string, object[], object> call = (name, args) => srid.GetMethod(name).Invoke(null, args);

            // GDAL_DATA is process-wide, so it is reset to null in finally.
            OSGeo.GDAL.Gdal.SetConfigOption("GDAL_DATA", dir);
            try
            {
                var list = (Dictionary<int, string>)call("GetSRIDList", new object[0]);
                // 4326 comes from gcs.csv and 32630 from pcs.csv. 96780 is in neither file yet is
                // listed, with its own name.
                Assert.Equal(new[] { 4326, 32630, 96780 }, list.Keys.ToArray());
                Assert.Equal("WGS 84 / UTM zone 30N", list[32630]);
                Assert.Equal("Serbia National Coordinate System", list[96780]);

                // Only the projected entry is returned, as a PRJstring carrying a UTM PROJ.4
                // string.
                var projected = ((IEnumerable<PRJstring>)call("GetProjSRIDs", new object[0])).Single();
                Assert.Equal("Transverse Mercator", projected.ProjectionSystem);
                Assert.Contains("+proj=utm +zone=30", projected.Proj4);

                Assert.Equal(32630, ((ProjectionOsr)call("GetCSbyID", new object[] { 32630 })).EPSG);
                Assert.Equal("Serbia National Coordinate System", ((ProjectionOsr)call("GetCSbyID", new object[] { 96780 })).HumanName);
                // 2100 is neither in the CSV files nor the extra entry, so GetCSbyID returns null.
                Assert.Null(call("GetCSbyID", new object[] { 2100 }));
            }
            finally
            {
                OSGeo.GDAL.Gdal.SetConfigOption("GDAL_DATA", null);
            }
        }

        /// <summary>Collects what the program writes to the trace (ControlLogger).</summary>
        class LogListener : TraceListener
        {
            /// <summary>
            /// Each Write and WriteLine call adds one entry, so a message written in pieces shows
            /// up as several entries.
            /// </summary>
            public readonly List<string> Lines = new List<string>();

            public override void Write(string message) { Lines.Add(message); }

            public override void WriteLine(string message) { Lines.Add(message); }
        }
    }
}

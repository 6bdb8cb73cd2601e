using System;
using System.Collections.Generic;
using Mivolor.Controls.Formatters;
using Mivolor.Controls.Geometries;
using Xunit;

namespace Mivolor.Tests
{
    /// <summary>
    /// Geometries read from and written to Well-Known Text (Formatters.WKT), and the measures of
    /// the geometry classes.
    /// </summary>
    public class GeometryTests
    {
        [Fact]
        public void WktPointLinePolygonRoundTrip()
        {
            Point point = (Point)WKT.Parse("point (1.5 -2e3)");
            Assert.Equal(1.5, point.X);
            Assert.Equal(-2000, point.Y);
            Assert.Equal("POINT (1.5 -2000)", WKT.Write(point));

            LineString line = (LineString)WKT.Parse("LINESTRING (0 0, 3 4, 3 10)");
            Assert.Equal(3, line.NumPoints);
            Assert.Equal(10, line.Vertices[2].Y);
            Assert.Equal("LINESTRING (0 0, 3 4, 3 10)", WKT.Write(line));

            // The rings come back closed even when the text leaves the last point out.
            Polygon polygon = (Polygon)WKT.Parse("POLYGON ((0 0, 4 0, 4 4, 0 4), (1 1, 1 2, 2 2, 2 1, 1 1))");
            Assert.Equal(5, polygon.ExteriorRing.NumPoints);
            Assert.Equal(1, polygon.NumInteriorRing);
            Assert.Equal("POLYGON ((0 0, 4 0, 4 4, 0 4, 0 0), (1 1, 1 2, 2 2, 2 1, 1 1))", WKT.Write(polygon));

            Assert.Equal("LINESTRING EMPTY", WKT.Write(WKT.Parse("LINESTRING EMPTY")));
        }

        [Fact]
        public void MalformedWktIsRefused()
        {
            Exception unclosed = Assert.Throws<Exception>(() => WKT.Parse("LINESTRING (0 0, 1 1"));
            Assert.Equal("Expected ')' or ',' but encountered ''", unclosed.Message);
            Exception word = Assert.Throws<Exception>(() => WKT.Parse("POINT (1 north)"));
            Assert.Equal("Expected a number but encountered 'north'", word.Message);
            Assert.Throws<Exception>(() => WKT.Parse("CIRCLE (0 0, 1)"));
        }

        [Fact]
        public void PolygonAreaAndCentroid()
        {
            // A hole wound against the exterior is subtracted, one wound with it is added.
            Polygon polygon = (Polygon)WKT.Parse("POLYGON ((0 0, 4 0, 4 2, 0 2, 0 0), (1 1, 1 1.5, 2 1.5, 2 1, 1 1))");
            Assert.Equal(8 - 0.5, polygon.Area, 9);
            polygon.InteriorRings = new List<LinearRing> { (LinearRing)((Polygon)WKT.Parse("POLYGON ((1 1, 2 1, 2 1.5, 1 1.5))")).ExteriorRing };
            Assert.Equal(8 + 0.5, polygon.Area, 9);

            Assert.Equal(2, polygon.Centroid.X, 9);
            Assert.Equal(1, polygon.Centroid.Y, 9);
        }

        [Fact]
        public void LineLengthInMeters()
        {
            // Along a parallel, a spherical mercator metre is cos(lat) / sqrt(1 - e² sin²(lat))
            // metres on the WGS84 ellipsoid; on the central meridian of its UTM zone (3°E, zone
            // 31) the grid scale is 0.9996. The line runs 1000 m east and 500 m back.
            const double R = 6378137, E2 = 0.00669437999014;
            double lat = 40 * Math.PI / 180;
            double x = R * 3 * Math.PI / 180;
            double y = R * Math.Log(Math.Tan(Math.PI / 4 + lat / 2));
            var line = new LineString(new List<Point> { new Point(x, y), new Point(x + 1000, y), new Point(x + 500, y) });
            double expected = 1500 * Math.Cos(lat) / Math.Sqrt(1 - E2 * Math.Sin(lat) * Math.Sin(lat)) * 0.9996;
            Assert.Equal(expected, line.MercatorLength, 2);
            Assert.Equal(0, new LineString().MercatorLength);
        }
    }
}

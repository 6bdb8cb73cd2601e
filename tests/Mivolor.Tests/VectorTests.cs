/*
 * Builds small vector sources and checks what the program's readers make of them: a shapefile made
 * by ogr2ogr, GeoJSON files, and a WFS served from a local HttpListener. The shapefile tests cover
 * field names, attribute types and values, text encoding detection and the projection range check.
 * The WFS and GeoJSON tests check geometries in spherical Mercator and the holes kept in
 * multipolygons. GeometryUtils is reached by reflection and tested on polyline centres and on
 * turning OGR geometries into DotSpatial collections.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Threading;
using DotSpatial.Topology;
using Fentafen.Mivolor;
using Mivolor.Controls;
using Mivolor.Controls.Vector;
using Xunit;

namespace Mivolor.Tests
{
    /// <summary>
    /// A shapefile read by StreamVectorFileReader, and the geometry work of Utils/GeometryUtils.
    /// </summary>
    public class VectorTests
    {
        /// <summary>Two features (a polygon with a hole, a multipolygon) with four attributes, made with ogr2ogr.</summary>
        static string Shapefile(string dir, string srs, double scale)
        {
            // The GeoJSON is written next to the shapefile that ogr2ogr creates from it.
            string json = Path.Combine(dir, "places.geojson"), shp = Path.Combine(dir, "places.shp");
            // Formats with the invariant culture, so a comma decimal separator never enters the
            // JSON. With scale 100000, the 0 to 30 coordinates become 0 to 3,000,000.
            Func<double, string> c = v => (v * scale).ToString(System.Globalization.CultureInfo.InvariantCulture);
            // The first feature is a 10 by 10 square. The second is one triangle wrapped as a
            // multipolygon. The names carry accented letters for the encoding checks, and
            // UTF8Encoding(false) writes no byte order mark.
            File.WriteAllText(json, "{\"type\":\"FeatureCollection\",\"features\":["
                + "{\"type\":\"Feature\",\"properties\":{\"name\":\"Málaga\",\"pop\":571026,\"area\":398.25,\"founded\":\"1980/05/01\"},"
                + "\"geometry\":{\"type\":\"Polygon\",\"coordinates\":[[[0,0],[" + c(10) + ",0],[" + c(10) + "," + c(10) + "],[0," + c(10) + "],[0,0]]]}},"
                + "{\"type\":\"Feature\",\"properties\":{\"name\":\"Córdoba\",\"pop\":325701,\"area\":1253.5,\"founded\":\"1990/12/31\"},"
                + "\"geometry\":{\"type\":\"MultiPolygon\",\"coordinates\":[[[[" + c(20) + "," + c(20) + "],[" + c(30) + "," + c(20) + "],[" + c(30) + "," + c(30) + "],[" + c(20) + "," + c(20) + "]]]]}}]}", new UTF8Encoding(false));
            // -a_srs labels the output with the given system without moving any coordinate.
            TestData.Gdal("ogr2ogr", "-f \"ESRI Shapefile\" -a_srs " + srs + " " + shp + " " + json);
            return shp;
        }

        [Fact]
        public void ReaderReadsShapefileAttributes()
        {
            string shp = Shapefile(TestData.NewFolder(), "EPSG:4326", 1);
            var reader = new StreamVectorFileReader(shp, ProjectionOsr.WGS84LatLon);

            // The field names come back in alphabetical order, not in the file's order.
            Assert.Equal(new[] { "area", "founded", "name", "pop" }, reader.LoadMetadataFields());

            // The feature index is zero-based.
            List<Parameter> second = reader.getAttributes(1);
            // The names are UTF-8 text, and the detector agrees.
            Assert.Same(Encoding.UTF8, reader.DetectedEncoding);
            // Here the attributes follow the file's field order, with types string, integer, real
            // and date.
            Assert.Equal(new[] { "name", "pop", "area", "founded" }, second.Select(p => p.NAME));
            Assert.Equal(new[] { ParameterType.STRINGTYPE, ParameterType.INTEGERTYPE, ParameterType.DOUBLETYPE, ParameterType.DATETYPE }, second.Select(p => p.TYPE));
            // Values are strings, and the real is formatted in the current culture, hence
            // 1253.5.ToString() rather than a literal.
            Assert.Equal(new[] { "Córdoba", "325701", 1253.5.ToString(), "1990/12/31" }, second.Select(p => p.VALUE));
            Assert.Equal("Málaga", reader.getAttributes(0)[0].VALUE);
            // A feature id the file does not have gives no attributes.
            Assert.Null(reader.getAttributes(2));
            reader.FinalizeAttributesRead();
            // After finalizing, no detected encoding remains.
            Assert.Null(reader.DetectedEncoding);

            // The encoding is judged on the first 40 features; plain ASCII there leaves later
            // UTF-8 text as OGR read it.
            string late = Path.Combine(Path.GetDirectoryName(shp), "late.geojson");
            // 41 point features: indexes 0 to 39 are named Town, and the accented name sits at
            // index 40, just past the first 40.
            File.WriteAllText(late, "{\"type\":\"FeatureCollection\",\"features\":[" + string.Join(",", Enumerable.Range(0, 41).Select(i =>
                "{\"type\":\"Feature\",\"properties\":{\"name\":\"" + (i < 40 ? "Town" : "Málaga") + "\"},\"geometry\":{\"type\":\"Point\",\"coordinates\":[" + i + ",0]}}")) + "]}", new UTF8Encoding(false));
            var lateReader = new StreamVectorFileReader(late, ProjectionOsr.WGS84LatLon);
            Assert.Equal("Málaga", lateReader.getAttributes(40)[0].VALUE);
            lateReader.FinalizeAttributesRead();
            // The non-streaming VectorFileReader must return the same text.
            Assert.Equal("Málaga", new VectorFileReader(late, ProjectionOsr.WGS84LatLon).getAttributes(40)[0].VALUE);
            // A reader made without a projection takes one.
            var bare = new StreamVectorFileReader();
            bare.Projection = ProjectionOsr.WGS84LatLon;
            Assert.Same(ProjectionOsr.WGS84LatLon, bare.Projection);

            // A layer with no features still names its fields.
            string empty = Path.Combine(Path.GetDirectoryName(shp), "empty.shp");
            // No feature has a negative pop, so the copy has the schema and no rows.
            TestData.Gdal("ogr2ogr", "-f \"ESRI Shapefile\" -where \"pop < 0\" " + empty + " " + shp);
            Assert.Equal(new[] { "area", "founded", "name", "pop" }, new StreamVectorFileReader(empty, ProjectionOsr.WGS84LatLon).LoadMetadataFields());
        }

        [Fact]
        public void VectorProjectionCheck()
        {
            string degrees = Shapefile(TestData.NewFolder(), "EPSG:4326", 1);
            // Degree coordinates from 0 to 30 lie within the world.
            Assert.Equal(OperationResult.SUCCESS, StreamVectorFileReader.checkVectorProjection(degrees, ProjectionOsr.WGS84LatLon));
            // Metres read as degrees fall outside the world.
            string metres = Shapefile(TestData.NewFolder(), "EPSG:32630", 100000);
            // Coordinates up to 3,000,000 are far beyond ±180 when read as degrees.
            Assert.Equal(OperationResult.OVERFLOW, StreamVectorFileReader.checkVectorProjection(metres, ProjectionOsr.WGS84LatLon));
            // The same metres are accepted for a UTM zone.
            Assert.Equal(OperationResult.SUCCESS, StreamVectorFileReader.checkVectorProjection(metres, ProjectionOsr.UTM(-3, 40)));
            // A missing file gives EXCEPTION rather than a range result.
            Assert.Equal(OperationResult.EXCEPTION, StreamVectorFileReader.checkVectorProjection(degrees + ".missing", ProjectionOsr.WGS84LatLon));
        }

        [Fact]
        public void ReaderReadsWfs()
        {
            // A WFS 1.0.0 on localhost with one feature type of two points; OGR's WFS driver asks
            // for the capabilities, the type's schema and its features.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            // Port 0 lets the system choose a free port. The probe stops right away, so
            // HttpListener can bind that port.
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Start();
            // OnlineResource points back at the same host and port, so OGR's later requests reach
            // this listener.
            string capabilities = "<WFS_Capabilities version=\"1.0.0\" xmlns=\"http://www.opengis.net/wfs\"><Service><Name>WFS</Name><Title>t</Title><OnlineResource>http://127.0.0.1:" + port + "/</OnlineResource></Service>"
                + "<FeatureTypeList><FeatureType><Name>places</Name><SRS>EPSG:4326</SRS><LatLongBoundingBox minx=\"0\" miny=\"0\" maxx=\"10\" maxy=\"10\"/></FeatureType></FeatureTypeList></WFS_Capabilities>";
            string schema = "<schema xmlns=\"http://www.w3.org/2001/XMLSchema\" xmlns:gml=\"http://www.opengis.net/gml\" elementFormDefault=\"qualified\"><import namespace=\"http://www.opengis.net/gml\"/>"
                + "<element name=\"places\" type=\"placesType\" substitutionGroup=\"gml:_Feature\"/><complexType name=\"placesType\"><complexContent><extension base=\"gml:AbstractFeatureType\"><sequence>"
                + "<element name=\"geom\" type=\"gml:PointPropertyType\"/></sequence></extension></complexContent></complexType></schema>";
            // Builds one GML featureMember holding a point at x,y with fid places.id.
            Func<int, int, int, string> member = (id, x, y) => "<gml:featureMember><places fid=\"places." + id + "\"><geom><gml:Point srsName=\"EPSG:4326\"><gml:coordinates>" + x + "," + y + "</gml:coordinates></gml:Point></geom></places></gml:featureMember>";
            string features = "<wfs:FeatureCollection xmlns:wfs=\"http://www.opengis.net/wfs\" xmlns:gml=\"http://www.opengis.net/gml\">" + member(1, 1, 2) + member(2, 3, 4) + "</wfs:FeatureCollection>";
            // Serves requests until Stop. GetContext then throws HttpListenerException and the
            // thread returns. IsBackground keeps it from holding the test process open.
            new Thread(() =>
            {
                while (listener.IsListening)
                {
                    HttpListenerContext context;
                    try { context = listener.GetContext(); } catch (HttpListenerException) { return; }
                    string request = context.Request.QueryString["REQUEST"];
                    // The REQUEST query parameter picks the reply. Any request other than
                    // GetCapabilities or DescribeFeatureType gets the two features.
                    byte[] body = Encoding.UTF8.GetBytes(request == "GetCapabilities" ? capabilities : request == "DescribeFeatureType" ? schema : features);
                    context.Response.OutputStream.Write(body, 0, body.Length);
                    context.Response.Close();
                }
            }) { IsBackground = true }.Start();
            try
            {
                // The WFS: prefix makes OGR use its WFS driver. The bounds cover the whole world,
                // and the third argument is null.
                var reader = new VectorFileReader("WFS:http://127.0.0.1:" + port + "/", new Bounds(-180, -90, 180, 90), null);
                reader.Read();
                // Both points, in spherical Mercator, and the source's projection.
                Assert.Equal(2, reader.Geometries.Count);
                // The first point has longitude 1. Its spherical Mercator x is 6378137·π/180 ≈
                // 111,319.49 m, so the geometries were converted.
                Assert.Equal(111319.49, reader.Geometries[0].Bounds.Left, 2);
                // Projection reports the source's geographic system, not Mercator.
                Assert.Contains("+proj=longlat +datum=WGS84", reader.Projection.Proj4);
            }
            finally
            {
                listener.Stop();
            }
        }

        [Fact]
        public void ReaderKeepsHolesOfMultipolygonPartsAndSkipsFeaturesWithoutGeometry()
        {
            string json = Path.Combine(TestData.NewFolder(), "parts.geojson");
            // The null-geometry feature comes first. The multipolygon's first part has one hole;
            // its second part is a triangle with none.
            File.WriteAllText(json, "{\"type\":\"FeatureCollection\",\"features\":["
                + "{\"type\":\"Feature\",\"properties\":{\"name\":\"b\"},\"geometry\":null},"
                + "{\"type\":\"Feature\",\"properties\":{\"name\":\"a\"},\"geometry\":{\"type\":\"MultiPolygon\",\"coordinates\":["
                + "[[[0,0],[10,0],[10,10],[0,10],[0,0]],[[2,2],[2,4],[4,4],[4,2],[2,2]]],[[[20,20],[30,20],[30,30],[20,20]]]]}}]}");
            var reader = new VectorFileReader(json, ProjectionOsr.WGS84LatLon);
            reader.Read();
            // Single shows that the feature without geometry produced nothing, and that the
            // multipolygon became one collection of polygons.
            var parts = (Controls.Geometries.AbstractGeometryCollection<Controls.Geometries.Polygon>)Assert.Single(reader.Geometries);
            Assert.Equal(new[] { 1, 0 }, parts.Collection.Select(part => part.NumInteriorRing));
        }

        static object GeometryUtils(string method, params object[] args)
        {
            // The method must be public and static; instance and private members are not searched.
            Type utils = typeof(ProjectionOsr).Assembly.GetType("Mivolor.Controls.Utils.GeometryUtils");
            return utils.GetMethod(method, BindingFlags.Public | BindingFlags.Static).Invoke(null, args);
        }

        [Fact]
        public void PolylineCenterIsTheMiddleOfTheSegmentThatPassesHalfTheLength()
        {
            var vertices = new List<Controls.Geometries.Point>
            {
                new Controls.Geometries.Point(0, 0, 0, 0),
                new Controls.Geometries.Point(10, 0, 100, 0),
                new Controls.Geometries.Point(10, 30, 100, 90)
            };
            // 40 long: half of it is passed on the second segment, whose middle is (10, 15); the
            // oblique line is measured on its own, 190 long, its half passed on the first segment.
            var center = (Controls.Geometries.Point)GeometryUtils("GetPolylineCenter", vertices, true);
            Assert.Equal(10, center.X);
            Assert.Equal(15, center.Y);
            // The oblique lengths are 100 and 90, so the half of 190 is 95, reached on the first
            // segment. Its midpoint is (50, 0), even though the plain centre lies on the second
            // segment.
            Assert.Equal(50, center.ObliqueX);
            Assert.Equal(0, center.ObliqueY);

            var still = new List<Controls.Geometries.Point> { new Controls.Geometries.Point(5, 5), new Controls.Geometries.Point(5, 5) };
            // Two equal points give a zero length, and no centre is returned.
            Assert.Null(GeometryUtils("GetPolylineCenter", still, false));
        }

        [Fact]
        public void GdalGeometriesBecomeDotSpatialCollections()
        {
            // The WKT is parsed into an OGR geometry, which is passed to GdalToDS.
            Func<string, IGeometryCollection> toDS = wkt => (IGeometryCollection)GeometryUtils("GdalToDS", OSGeo.OGR.Geometry.CreateFromWkt(wkt));
            // Intersects a square 0.2 wide centred on (x, y). A point inside a hole therefore
            // misses the polygon.
            Func<IGeometry, double, double, bool> hits = (g, x, y) => new DotSpatial.Topology.Point(x, y).Buffer(0.1, BufferStyle.CapSquare).Intersects(g);

            // A polygon keeps its hole.
            IGeometryCollection polygon = toDS("POLYGON ((0 0, 10 0, 10 10, 0 10, 0 0), (4 4, 6 4, 6 6, 4 6, 4 4))");
            Assert.Equal(1, polygon.NumGeometries);
            Assert.True(hits(polygon, 1, 1));
            // (5, 5) lies in the hole.
            Assert.False(hits(polygon, 5, 5));

            // Each part of a multipolygon keeps its exterior ring only.
            IGeometryCollection multi = toDS("MULTIPOLYGON (((0 0, 10 0, 10 10, 0 10, 0 0), (4 4, 6 4, 6 6, 4 6, 4 4)), ((20 20, 30 20, 30 30, 20 20)))");
            Assert.Equal(2, multi.NumGeometries);
            // The same (5, 5) hits here, because the first part lost its hole.
            Assert.True(hits(multi, 5, 5));
            // The second part is the triangle reaching x = 30.
            Assert.Equal(30, multi.GetGeometryN(1).Envelope.Maximum.X);

            IGeometryCollection lines = toDS("MULTILINESTRING ((0 0, 10 0), (0 5, 10 5))");
            Assert.Equal(2, lines.NumGeometries);
            Assert.True(hits(lines, 3, 5));
            // y = 3 is 2 away from both lines, far outside the 0.1 buffer.
            Assert.False(hits(lines, 3, 3));

            // A single point still becomes a collection, hit from 0.05 away.
            Assert.True(hits(toDS("POINT (7 8)"), 7.05, 8));
            // A geometry collection yields null rather than a collection.
            Assert.Null(toDS("GEOMETRYCOLLECTION (POINT (1 1))"));
        }
    }
}

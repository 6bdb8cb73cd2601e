// Stand-in for DotSpatial.Topology and DotSpatial.Topology.Utilities: the geometry types and
// members that the program calls, handing the work (lengths, centroids, buffers, overlays,
// predicates, WKT) to NetTopologySuite.
using System;
using System.Collections.Generic;
using System.Linq;
using Nts = NetTopologySuite.Geometries;

namespace DotSpatial.Topology
{
    /// <summary>End cap of a buffer.</summary>
    public enum BufferStyle
    {
        CapRound = 1,
        CapButt = 2,
        CapSquare = 3
    }

    /// <summary>A coordinate; it is NetTopologySuite's, so arrays of it pass straight through.</summary>
    public class Coordinate : Nts.CoordinateZ
    {
        public Coordinate()
        {
        }

        public Coordinate(double x, double y)
            : base(x, y)
        {
        }

        public Coordinate(double x, double y, double z)
            : base(x, y, z)
        {
        }
    }

    public interface IEnvelope
    {
        Coordinate Minimum { get; }
        Coordinate Maximum { get; }
    }

    public interface IGeometry
    {
        int NumGeometries { get; }
        IEnvelope Envelope { get; }
        IGeometry GetGeometryN(int n);
        IGeometry Buffer(double distance, BufferStyle endCapStyle);
        bool Intersects(IGeometry geom);
    }

    public interface IPoint : IGeometry
    {
        double X { get; }
        double Y { get; }
    }

    public interface IBasicLineString
    {
    }

    public interface ILineString : IGeometry, IBasicLineString
    {
    }

    public interface ILinearRing : ILineString
    {
    }

    public interface IPolygon : IGeometry
    {
    }

    public interface IGeometryCollection : IGeometry
    {
    }

    public interface IMultiPoint : IGeometryCollection
    {
    }

    public interface IMultiLineString : IGeometryCollection
    {
    }

    public interface IMultiPolygon : IGeometryCollection
    {
    }

    public interface IGeometryFactory
    {
        IPoint CreatePoint(Coordinate coordinate);
        ILineString CreateLineString(IList<Coordinate> coordinates);
        ILinearRing CreateLinearRing(IList<Coordinate> coordinates);
        IPolygon CreatePolygon(ILinearRing shell, ILinearRing[] holes);
        IMultiPoint CreateMultiPoint(IEnumerable<Coordinate> coordinates);
        IMultiPoint CreateMultiPoint(IPoint[] points);
        IMultiLineString CreateMultiLineString(IBasicLineString[] lineStrings);
        IMultiPolygon CreateMultiPolygon(IPolygon[] polygons);
        IGeometryCollection CreateGeometryCollection(IGeometry[] geometries);
    }

    /// <summary>A geometry: a NetTopologySuite geometry behind DotSpatial's members.</summary>
    public abstract class Geometry : IGeometry
    {
        internal static readonly Nts.GeometryFactory Factory = new Nts.GeometryFactory();

        internal Nts.Geometry Inner;

        internal Geometry(Nts.Geometry inner)
        {
            Inner = inner;
        }

        /// <summary>NetTopologySuite's copy of coordinates (the array type it needs).</summary>
        internal static Nts.Coordinate[] Copy(IEnumerable<Coordinate> coordinates)
        {
            return coordinates == null ? new Nts.Coordinate[0] : coordinates.Select(c => (Nts.Coordinate)c).ToArray();
        }

        /// <summary>Wraps a NetTopologySuite result in the DotSpatial type of its kind.</summary>
        internal static Geometry Wrap(Nts.Geometry g)
        {
            if (g is Nts.Point)
                return new Point((Nts.Point)g);
            if (g is Nts.LinearRing)
                return new LinearRing((Nts.LinearRing)g);
            if (g is Nts.LineString)
                return new LineString((Nts.LineString)g);
            if (g is Nts.Polygon)
                return new Polygon((Nts.Polygon)g);
            if (g is Nts.MultiPoint)
                return new MultiPoint((Nts.MultiPoint)g);
            if (g is Nts.MultiLineString)
                return new MultiLineString((Nts.MultiLineString)g);
            if (g is Nts.MultiPolygon)
                return new MultiPolygon((Nts.MultiPolygon)g);
            return new GeometryCollection((Nts.GeometryCollection)g);
        }

        internal static Nts.Geometry Of(IGeometry g)
        {
            return ((Geometry)g).Inner;
        }

        public double Length
        {
            get { return Inner.Length; }
        }

        public IPoint Centroid
        {
            get { return new Point(Inner.Centroid); }
        }

        public int NumGeometries
        {
            get { return Inner.NumGeometries; }
        }

        public IEnvelope Envelope
        {
            get { return new Envelope(Inner.EnvelopeInternal); }
        }

        /// <summary>
        /// Each call wraps the part in a new object, so two calls for the same n return different
        /// references, whereas DotSpatial's collections hand back the stored part itself.
        /// </summary>
        public IGeometry GetGeometryN(int n)
        {
            return Wrap(Inner.GetGeometryN(n));
        }

        public IGeometry Buffer(double distance, BufferStyle endCapStyle)
        {
            var parameters = new NetTopologySuite.Operation.Buffer.BufferParameters { EndCapStyle = (NetTopologySuite.Operation.Buffer.EndCapStyle)endCapStyle };
            return Wrap(Inner.Buffer(distance, parameters));
        }

        public bool Intersects(IGeometry geom)
        {
            return Inner.Intersects(Of(geom));
        }

        public bool Covers(IGeometry geom)
        {
            return Inner.Covers(Of(geom));
        }

        public IGeometry Difference(IGeometry geom)
        {
            return Wrap(Inner.Difference(Of(geom)));
        }
    }

    /// <summary>The bounding box of a geometry.</summary>
    internal class Envelope : IEnvelope
    {
        private readonly Nts.Envelope inner;

        internal Envelope(Nts.Envelope inner)
        {
            this.inner = inner;
        }

        public Coordinate Minimum
        {
            get { return new Coordinate(inner.MinX, inner.MinY); }
        }

        public Coordinate Maximum
        {
            get { return new Coordinate(inner.MaxX, inner.MaxY); }
        }
    }

    public class Point : Geometry, IPoint
    {
        public Point(double x, double y)
            : base(Factory.CreatePoint(new Nts.Coordinate(x, y)))
        {
        }

        internal Point(Nts.Point inner)
            : base(inner)
        {
        }

        public double X
        {
            get { return ((Nts.Point)Inner).X; }
        }

        public double Y
        {
            get { return ((Nts.Point)Inner).Y; }
        }
    }

    public class LineString : Geometry, ILineString
    {
        public LineString(IEnumerable<Coordinate> coordinates)
            : base(Factory.CreateLineString(Copy(coordinates)))
        {
        }

        internal LineString(Nts.LineString inner)
            : base(inner)
        {
        }
    }

    public class LinearRing : LineString, ILinearRing
    {
        public LinearRing(IEnumerable<Coordinate> coordinates)
            : base(Factory.CreateLinearRing(Copy(coordinates)))
        {
        }

        internal LinearRing(Nts.LinearRing inner)
            : base(inner)
        {
        }
    }

    public class Polygon : Geometry, IPolygon
    {
        /// <summary>A polygon whose shell is the closed ring of coordinates.</summary>
        public Polygon(IEnumerable<Coordinate> shell)
            : base(Factory.CreatePolygon(Copy(shell)))
        {
        }

        public Polygon(ILinearRing shell)
            : this(shell, null)
        {
        }

        public Polygon(ILinearRing shell, ILinearRing[] holes)
            : base(Factory.CreatePolygon((Nts.LinearRing)Of(shell), holes == null ? null : holes.Select(h => (Nts.LinearRing)Of(h)).ToArray()))
        {
        }

        internal Polygon(Nts.Polygon inner)
            : base(inner)
        {
        }
    }

    /// <summary>
    /// The collection classes are internal here and come only from the factory or from wrapped
    /// results, whereas DotSpatial's collection classes are public with public constructors.
    /// </summary>
    internal class GeometryCollection : Geometry, IGeometryCollection
    {
        internal GeometryCollection(Nts.GeometryCollection inner)
            : base(inner)
        {
        }
    }

    internal class MultiPoint : GeometryCollection, IMultiPoint
    {
        internal MultiPoint(Nts.MultiPoint inner)
            : base(inner)
        {
        }
    }

    internal class MultiLineString : GeometryCollection, IMultiLineString
    {
        internal MultiLineString(Nts.MultiLineString inner)
            : base(inner)
        {
        }
    }

    internal class MultiPolygon : GeometryCollection, IMultiPolygon
    {
        internal MultiPolygon(Nts.MultiPolygon inner)
            : base(inner)
        {
        }
    }

    /// <summary>Makes geometries; Default is the shared factory.</summary>
    public class GeometryFactory : IGeometryFactory
    {
        public static readonly IGeometryFactory Default = new GeometryFactory();

        public IPoint CreatePoint(Coordinate coordinate)
        {
            return new Point(Geometry.Factory.CreatePoint(coordinate));
        }

        public ILineString CreateLineString(IList<Coordinate> coordinates)
        {
            return new LineString(coordinates);
        }

        public ILinearRing CreateLinearRing(IList<Coordinate> coordinates)
        {
            return new LinearRing(coordinates);
        }

        public IPolygon CreatePolygon(ILinearRing shell, ILinearRing[] holes)
        {
            return new Polygon(shell, holes);
        }

        public IMultiPoint CreateMultiPoint(IEnumerable<Coordinate> coordinates)
        {
            return new MultiPoint(Geometry.Factory.CreateMultiPointFromCoords(Geometry.Copy(coordinates)));
        }

        public IMultiPoint CreateMultiPoint(IPoint[] points)
        {
            return new MultiPoint(Geometry.Factory.CreateMultiPoint(points.Select(p => (Nts.Point)Geometry.Of(p)).ToArray()));
        }

        public IMultiLineString CreateMultiLineString(IBasicLineString[] lineStrings)
        {
            return new MultiLineString(Geometry.Factory.CreateMultiLineString(lineStrings.Select(l => (Nts.LineString)Geometry.Of((IGeometry)l)).ToArray()));
        }

        public IMultiPolygon CreateMultiPolygon(IPolygon[] polygons)
        {
            return new MultiPolygon(Geometry.Factory.CreateMultiPolygon(polygons.Select(p => (Nts.Polygon)Geometry.Of(p)).ToArray()));
        }

        public IGeometryCollection CreateGeometryCollection(IGeometry[] geometries)
        {
            return new GeometryCollection(Geometry.Factory.CreateGeometryCollection(geometries.Select(Geometry.Of).ToArray()));
        }
    }
}

namespace DotSpatial.Topology.Utilities
{
    /// <summary>Writes geometries as WKT (two dimensions).</summary>
    public class WktWriter
    {
        public string Write(IGeometry geometry)
        {
            return new NetTopologySuite.IO.WKTWriter(2).Write(Geometry.Of(geometry));
        }
    }
}

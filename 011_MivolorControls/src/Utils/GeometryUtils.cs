/*
 * Geometry helpers for the map controls: a label point on a polyline, a vertex average for
 * polygons, a hit test, and conversions into DotSpatial topology objects. GetPolylineCenter and
 * GetCentroidOfPolygon work on plain point lists and can fill the oblique coordinates as well as X
 * and Y. Intersects converts the control's geometry through the private ToDS* family, which maps
 * each vertex through MapMode and recurses into collections, then tests it against a small buffer.
 * GdalToDS separately turns an OGR geometry from GDAL into a DotSpatial geometry collection.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Mivolor.Controls.Geometries;
using DotSpatial.Topology;

namespace Mivolor.Controls.Utils
{
    class GeometryUtils
    {
        /// <summary>
        /// Returns the midpoint of the segment in which half the total length is reached, not the
        /// exact point at half length. Segments of length 2 and 10 give a half of 6; the running
        /// sum 2 does not pass it but 12 does, so the second segment's midpoint is returned.
        /// </summary>
        public static Geometries.Point GetPolylineCenter(List<Geometries.Point> vertices, bool useObliqueCoords)
        {
            DotSpatial.Topology.LineString lns = new DotSpatial.Topology.LineString(vertices.Select<Geometries.Point, Coordinate>(v => new Coordinate(v.X, v.Y)));
            double distSum = lns.Length;
            double halfDist = distSum / 2;
            double sum = 0;
            // This stays null when no running sum exceeds half the length, for example when the
            // total length is zero, and the method then returns null.
            IPoint middlePointES = null;
            for (int i = 0; i < vertices.Count - 1; i++)
            {
                var g = new DotSpatial.Topology.LineString(new[] {
                        new Coordinate(vertices[i].X, vertices[i].Y),
                        new Coordinate(vertices[i+1].X, vertices[i+1].Y) });
                // Each segment is rebuilt as its own two-point LineString so that its Length and
                // Centroid come from the library; a two-point line's centroid is its midpoint.
                sum += g.Length;
                // The test is strict, so a segment that ends exactly at the halfway mark is passed
                // over in favour of the next one.
                if (sum > halfDist)
                {
                    middlePointES = g.Centroid;
                    break;
                }
            }
            if (middlePointES == null)
                return null;
            Geometries.Point retVal = new Geometries.Point(middlePointES.X, middlePointES.Y);

            // The oblique midpoint is searched separately along the polyline through
            // ObliqueX/ObliqueY, so the segment found there may differ from the one found for X
            // and Y.
            if (useObliqueCoords)
            {
                double halfDistOb = new DotSpatial.Topology.LineString(vertices.Select<Geometries.Point, Coordinate>(v => new Coordinate(v.ObliqueX, v.ObliqueY))).Length / 2;
                double sumOb = 0;
                IPoint middlePointOb = null;
                for (int i = 0; i < vertices.Count - 1; i++)
                {
                    var g = new DotSpatial.Topology.LineString(new[] {
                            new Coordinate(vertices[i].ObliqueX, vertices[i].ObliqueY),
                            new Coordinate(vertices[i+1].ObliqueX, vertices[i+1].ObliqueY) });
                    sumOb += g.Length;
                    if (sumOb > halfDistOb)
                    {
                        middlePointOb = g.Centroid;
                        break;
                    }
                }
                if (middlePointOb != null)
                {
                    // The casts truncate toward zero; if no oblique midpoint is found, the oblique
                    // values stay as the Point constructor left them.
                    retVal.ObliqueX = (int)middlePointOb.X;
                    retVal.ObliqueY = (int)middlePointOb.Y;
                }
            }

            return retVal;
        }

        /// <summary>
        /// Returns the plain average of the listed vertices, not the area centroid. Each entry
        /// weighs equally, so a closing vertex that repeats the first one counts twice.
        /// </summary>
        public static Geometries.Point GetCentroidOfPolygon(List<Geometries.Point> vertices, bool useObliqueCoords)
        {            
            Geometries.Point retVal = new Geometries.Point();
            foreach (Geometries.Point p in vertices)
            {
                retVal.X += p.X;
                retVal.Y += p.Y;
            }
            retVal.X /= vertices.Count;
            retVal.Y /= vertices.Count;

            if (useObliqueCoords)
            {
                retVal.ObliqueX = 0;
                retVal.ObliqueY = 0;
                foreach (Geometries.Point p in vertices)
                {
                    retVal.ObliqueX += p.ObliqueX;
                    retVal.ObliqueY += p.ObliqueY;
                }
                retVal.ObliqueX /= vertices.Count;
                retVal.ObliqueY /= vertices.Count;
            }

            return retVal;
        }

        /// <summary>
        /// x and y must be in the space produced by MapMode.TransformFromPixelPointToScreen,
        /// because the geometry is converted there before the test. The query point is widened by a
        /// 5.0 buffer with square caps, so a hit need not land exactly on a line or point.
        /// </summary>
        public static bool Intersects(Geometries.Geometry geometry, double x, double y, MapMode mapMode)
        {
            var geom = ToDSGeometry(geometry, mapMode);
            var point = new DotSpatial.Topology.Point(x, y);
            return point.Buffer(5.0, BufferStyle.CapSquare).Intersects(geom);
        }

        /// <summary>
        /// Type tests run in order and the first match wins, and anything unmatched raises
        /// NotSupportedException. ToDSGeometryCollection calls back here, so nested collections
        /// convert recursively.
        /// </summary>
        private static IGeometry ToDSGeometry(Geometries.Geometry geometry, MapMode mapMode)
        {
            if (geometry is Geometries.Point)
                return ToDSPoint(geometry as Geometries.Point, mapMode);
            if (geometry is Geometries.LineString)
                return ToDSLineString(geometry as Geometries.LineString, mapMode);
            if (geometry is Geometries.Polygon)
                return ToDSPolygon(geometry as Geometries.Polygon, mapMode);
            if (geometry is AbstractGeometryCollection<Geometries.Point>)
                return ToDSMultiPoint(geometry as AbstractGeometryCollection<Geometries.Point>, mapMode);
            if (geometry is AbstractGeometryCollection<Geometries.LineString>)
                return ToDSMultiLineString(geometry as AbstractGeometryCollection<Geometries.LineString>, mapMode);
            if (geometry is AbstractGeometryCollection<Geometries.Polygon>)
                return ToDSMultiPolygon(geometry as AbstractGeometryCollection<Geometries.Polygon>, mapMode);
            if (geometry is AbstractGeometryCollection<Geometries.Geometry>)
                return ToDSGeometryCollection(geometry as AbstractGeometryCollection<Geometries.Geometry>, mapMode);
            throw new NotSupportedException("Type " + geometry.GetType().FullName + " not supported");
        }

        /// <summary>
        /// Every converted vertex passes through the MapMode transform, and the resulting
        /// Coordinate keeps only its X and Y.
        /// </summary>
        private static Coordinate ToDSCoordinate(Geometries.Point point, MapMode mapMode)
        {
            XY temp = mapMode.TransformFromPixelPointToScreen(point);
            return new Coordinate(temp.X, temp.Y);
        }

        private static IPoint ToDSPoint(Geometries.Point point, MapMode mapMode)
        {
            return GeometryFactory.Default.CreatePoint(ToDSCoordinate(point, mapMode));
        }

        private static ILineString ToDSLineString(Geometries.LineString lineString, MapMode mapMode)
        {
            // The array is sized from NumPoints and filled from Vertices, so the two must agree in
            // count.
            var vs = new Coordinate[lineString.NumPoints];
            int i = 0;
            foreach (Geometries.Point p in lineString.Vertices)
            {
                vs[i++] = ToDSCoordinate(p, mapMode);
            }
            return GeometryFactory.Default.CreateLineString(vs);
        }

        private static ILinearRing ToDSLinearRing(Geometries.LinearRing linearRing, MapMode mapMode)
        {
            var vsLr = new Coordinate[linearRing.NumPoints];
            int i = 0;
            foreach (Geometries.Point p in linearRing.Vertices)
            {
                vsLr[i++] = ToDSCoordinate(p, mapMode);
            }
            return GeometryFactory.Default.CreateLinearRing(vsLr);
        }

        private static IPolygon ToDSPolygon(Geometries.Polygon polygon, MapMode mapMode)
        {
            // The exterior ring becomes the shell and each interior ring, in order, becomes a
            // hole.
            var rrExterior = ToDSLinearRing(polygon.ExteriorRing, mapMode);
            var rrInterion = new ILinearRing[polygon.InteriorRings.Count];
            int i = 0;
            foreach (Geometries.LinearRing linearRing in polygon.InteriorRings)
            {
                rrInterion[i++] = ToDSLinearRing(linearRing, mapMode);
            }
            return GeometryFactory.Default.CreatePolygon(rrExterior, rrInterion);
        }

        private static IMultiPoint ToDSMultiPoint(AbstractGeometryCollection<Geometries.Point> multiPoint, MapMode mapMode)
        {
            // Each member goes through the single-type converter, so every vertex gets the same
            // MapMode transform.
            var pRet = new IPoint[multiPoint.Collection.Count];
            int i = 0;
            foreach (Geometries.Point p in multiPoint.Collection)
            {
                pRet[i++] = ToDSPoint(p, mapMode);
            }
            return GeometryFactory.Default.CreateMultiPoint(pRet);
        }

        private static IMultiLineString ToDSMultiLineString(AbstractGeometryCollection<Geometries.LineString> multiLineString, MapMode mapMode)
        {
            var vlsRet = new ILineString[multiLineString.Collection.Count];
            int i = 0;
            foreach (Geometries.LineString ls in multiLineString.Collection)
            {
                vlsRet[i++] = ToDSLineString(ls, mapMode);
            }
            return GeometryFactory.Default.CreateMultiLineString(vlsRet);
        }

        private static IMultiPolygon ToDSMultiPolygon(AbstractGeometryCollection<Geometries.Polygon> multiPolygon, MapMode mapMode)
        {
            var polsRet = new IPolygon[multiPolygon.Collection.Count];
            int i = 0;
            foreach (Geometries.Polygon p in multiPolygon.Collection)
            {
                polsRet[i++] = ToDSPolygon(p, mapMode);
            }
            return GeometryFactory.Default.CreateMultiPolygon(polsRet);
        }

        private static IGeometryCollection ToDSGeometryCollection(AbstractGeometryCollection<Geometries.Geometry> geometryCollection, MapMode mapMode)
        {
            var geomsRet = new IGeometry[geometryCollection.Collection.Count];
            int i = 0;
            foreach (Geometries.Geometry g in geometryCollection.Collection)
            {
                geomsRet[i++] = ToDSGeometry(g, mapMode);
            }
            return GeometryFactory.Default.CreateGeometryCollection(geomsRet);
        }

        /// <summary>
        /// Always wraps the result in a geometry collection, even for a single point, line or
        /// polygon, and returns null for types no case lists, such as geometry collections. Only X
        /// and Y are read, so the Z of the 25D types is dropped.
        /// </summary>
        public static IGeometryCollection GdalToDS(OSGeo.OGR.Geometry geom)
        {
            List<IGeometry> ret = new List<IGeometry>();
            var type = geom.GetGeometryType();

            switch (type)
            {
                case OSGeo.OGR.wkbGeometryType.wkbUnknown:
                case OSGeo.OGR.wkbGeometryType.wkbPoint:
                case OSGeo.OGR.wkbGeometryType.wkbPoint25D:
                case OSGeo.OGR.wkbGeometryType.wkbMultiPoint:
                case OSGeo.OGR.wkbGeometryType.wkbMultiPoint25D:
                case OSGeo.OGR.wkbGeometryType.wkbNone:
                    {
                        // With sub-geometries, each non-null one yields a single point from its
                        // own first vertex, or from its first child's first vertex when it has
                        // none. Without sub-geometries, the geometry's own first vertex is used.
                        if (geom.GetGeometryCount() > 0)
                        {
                            for (int i = 0; i < geom.GetGeometryCount(); i++)
                            {
                                var subGeom = geom.GetGeometryRef(i);
                                if (subGeom != null)
                                {
                                    double x = subGeom.GetPointCount() > 0 ? subGeom.GetX(0) : subGeom.GetGeometryRef(0).GetX(0);
                                    double y = subGeom.GetPointCount() > 0 ? subGeom.GetY(0) : subGeom.GetGeometryRef(0).GetY(0);
                                    var coordinate = new Coordinate(x, y);
                                    ret.Add((GeometryFactory.Default.CreatePoint(coordinate)));
                                }
                            }
                        }
                        else
                        {
                            if (geom != null)
                            {
                                var coordinate = new Coordinate(geom.GetX(0), geom.GetY(0));
                                ret.Add((GeometryFactory.Default.CreatePoint(coordinate)));
                            }
                        }
                        return GeometryFactory.Default.CreateGeometryCollection(ret.ToArray());
                    }

                case OSGeo.OGR.wkbGeometryType.wkbLineString:
                case OSGeo.OGR.wkbGeometryType.wkbLineString25D:
                case OSGeo.OGR.wkbGeometryType.wkbMultiLineString:
                case OSGeo.OGR.wkbGeometryType.wkbMultiLineString25D:
                case OSGeo.OGR.wkbGeometryType.wkbLinearRing:
                    {
                        // Each non-null part of a multi-line becomes one line string built from
                        // its vertices. A plain line string or ring has no parts and is converted
                        // from its own vertices in the outer else branch.
                        if (geom.GetGeometryCount() > 0)
                        {
                            for (int i = 0; i < geom.GetGeometryCount(); i++)
                            {
                                var subGeom = geom.GetGeometryRef(i);
                                if (subGeom != null)
                                {
                                    if (subGeom.GetPointCount() >= 0)
                                    {
                                        List<Coordinate> tempCollection = new List<Coordinate>();
                                        for (int j = 0; j < subGeom.GetPointCount(); j++)
                                        {
                                            tempCollection.Add(new Coordinate(subGeom.GetX(j), subGeom.GetY(j)));
                                        }
                                        ILineString ls = GeometryFactory.Default.CreateLineString(tempCollection.ToArray());
                                        ret.Add(ls);
                                    }
                                    else
                                    {
                                        List<Coordinate> tempCollection = new List<Coordinate>();
                                        for (int j = 0; j < subGeom.GetGeometryRef(0).GetPointCount(); j++)
                                        {
                                            tempCollection.Add(new Coordinate(subGeom.GetGeometryRef(0).GetX(j), subGeom.GetGeometryRef(0).GetY(j)));
                                        }
                                        ILineString ls = GeometryFactory.Default.CreateLineString(tempCollection.ToArray());
                                        ret.Add(ls);
                                    }
                                }
                            }
                        }
                        else
                        {
                            List<Coordinate> tempCollection = new List<Coordinate>();
                            for (int j = 0; j < geom.GetPointCount(); j++)
                            {
                                tempCollection.Add(new Coordinate(geom.GetX(j), geom.GetY(j)));
                            }
                            ILineString ls = GeometryFactory.Default.CreateLineString(tempCollection.ToArray());
                            ret.Add(ls);
                        }
                        return GeometryFactory.Default.CreateGeometryCollection(ret.ToArray());
                    }
                case OSGeo.OGR.wkbGeometryType.wkbPolygon:
                case OSGeo.OGR.wkbGeometryType.wkbPolygon25D:
                    {
                        // Ring 0 is the exterior and later rings are holes, and a null ring is
                        // skipped. If ring 0 is the null one, no exterior is set and the polygon
                        // is not added, leaving an empty collection.
                        if (geom.GetGeometryCount() >= 0)
                        {
                            ILinearRing exteriorRing = null;
                            List<ILinearRing> interiorRing = new List<ILinearRing>();
                            for (int i = 0; i < geom.GetGeometryCount(); i++)
                            {
                                var subGeom = geom.GetGeometryRef(i);
                                if (subGeom != null)
                                {
                                    List<Coordinate> tempCollection = new List<Coordinate>();
                                    for (int j = 0; j < subGeom.GetPointCount(); j++)
                                    {
                                        tempCollection.Add(new Coordinate(subGeom.GetX(j), subGeom.GetY(j)));
                                    }
                                    if (i == 0)
                                    {
                                        exteriorRing = GeometryFactory.Default.CreateLinearRing(tempCollection.ToArray());
                                    }
                                    else
                                    {
                                        interiorRing.Add(GeometryFactory.Default.CreateLinearRing(tempCollection.ToArray()));
                                    }
                                }
                            }
                            if (exteriorRing != null)
                            {
                                // The holes go in as an array, which is empty when the OGR polygon
                                // has only one ring.
                                var polygon = GeometryFactory.Default.CreatePolygon(exteriorRing, interiorRing.ToArray());
                                ret.Add(polygon);
                            }
                        }
                        else
                        {
                            if (geom != null)
                            {
                                List<Coordinate> tempCollection = new List<Coordinate>();
                                for (int j = 0; j < geom.GetPointCount(); j++)
                                {
                                    tempCollection.Add(new Coordinate(geom.GetX(j), geom.GetY(j)));
                                }
                                ILinearRing exteriorRing = GeometryFactory.Default.CreateLinearRing(tempCollection.ToArray());
                                IPolygon polygon = GeometryFactory.Default.CreatePolygon(exteriorRing, null);
                                ret.Add(polygon);
                            }
                        }
                        return GeometryFactory.Default.CreateGeometryCollection(ret.ToArray());
                    }

                case OSGeo.OGR.wkbGeometryType.wkbMultiPolygon:
                case OSGeo.OGR.wkbGeometryType.wkbMultiPolygon25D:
                    {
                        // Only ring 0 of each part is read, so every part's holes are dropped and
                        // each polygon is built with no interior rings; null parts are skipped.
                        for (int i = 0; i < geom.GetGeometryCount(); i++)
                        {
                            var subGeom = geom.GetGeometryRef(i);
                            if (subGeom != null)
                            {
                                List<Coordinate> tempCollection = new List<Coordinate>();
                                for (int j = 0; j < subGeom.GetGeometryRef(0).GetPointCount(); j++)
                                {
                                    tempCollection.Add(new Coordinate(subGeom.GetGeometryRef(0).GetX(j), subGeom.GetGeometryRef(0).GetY(j)));
                                }
                                ILinearRing exteriorRing = GeometryFactory.Default.CreateLinearRing(tempCollection.ToArray());
                                IPolygon polygon = GeometryFactory.Default.CreatePolygon(exteriorRing, null);
                                ret.Add(polygon);
                            }
                        }
                        return GeometryFactory.Default.CreateGeometryCollection(ret.ToArray());
                    }
                default:
                    return null;
            }
        }
    }
}

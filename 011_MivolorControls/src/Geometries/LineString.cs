using System;
using System.Collections.Generic;
using Mivolor.Controls.Projections;

namespace Mivolor.Controls.Geometries
{
    /// <summary>
    /// A line through a list of points; bounds and centroid are cached and must be refreshed
    /// (UpdateBounds, UpdateCentroid) whenever the vertices change.
    /// </summary>
    public class LineString : Geometry
    {
        private List<Point> _vertices;
        protected Bounds InternalBounds;

        /// <summary>
        /// Placeholder centroid with oblique coordinates of -9999, also used while the line has no
        /// vertices.
        /// </summary>
        private Point _centroid = new Point(0, 0, -9999, -9999);

        /// <summary>
        /// The list is kept, not copied, so the caller's later changes show through.
        /// </summary>
        public LineString(List<Point> vertices)
        {
            _vertices = vertices;
            UpdateBounds();
            UpdateCentroid(true, true);
        }

        public LineString()
            : this(new List<Point>())
        {
        }

        #region Properties & Functions

        public List<Point> Vertices
        {
            get { return _vertices; }
            set
            {
                _vertices = value;
                UpdateBounds();
                UpdateCentroid(true, true);
            }
        }

        public int NumPoints
        {
            get { return _vertices.Count; }
        }

        /// <summary>
        /// Length in meters of a line in spherical mercator coordinates. Every vertex is
        /// projected into the one UTM zone picked from the first vertex, as LinearRing's
        /// MercatorArea does.
        /// </summary>
        public double MercatorLength
        {
            get
            {
                if (_vertices.Count < 2)
                {
                    return 0;
                }
                XY firstPointLatLon = ProjectionOsr.SphericalMercator.ToLatLon(_vertices[0].XY);
                ProjectionOsr prj = ProjectionOsr.UTM(firstPointLatLon.X, firstPointLatLon.Y);
                double length = 0;
                XY previous = ProjectionOsr.SphericalMercator.To(prj, _vertices[0].XY);
                for (int i = 1; i < _vertices.Count; i++)
                {
                    XY current = ProjectionOsr.SphericalMercator.To(prj, _vertices[i].XY);
                    length += Distance(previous.X, previous.Y, current.X, current.Y);
                    previous = current;
                }
                return length;
            }
        }

        public override bool IsEmpty()
        {
            return _vertices == null || _vertices.Count == 0;
        }

        /// <summary>
        /// Bounds stay null when the line has no vertices; callers must handle a null Bounds.
        /// </summary>
        public override void UpdateBounds()
        {
            InternalBounds = null;
            if (IsEmpty())
            {
                return;
            }
            InternalBounds = new Bounds(_vertices[0].X, _vertices[0].Y);
            for (int i = 1; i < _vertices.Count; i++)
            {
                InternalBounds.Expand(_vertices[i].X, _vertices[i].Y);
            }
        }

        /// <summary>
        /// True when a vertex lies inside the bounds or a segment crosses them.
        /// </summary>
        public override bool IsPartiallyInside(Bounds bounds)
        {
            if (IsEmpty() || (InternalBounds != null && !InternalBounds.Intersects(bounds)))
            {
                return false;
            }
            for (int i = 0; i < _vertices.Count; i++)
            {
                if (_vertices[i].IsPartiallyInside(bounds))
                {
                    return true;
                }
            }
            for (int i = 0; i < _vertices.Count - 1; i++)
            {
                if (SegmentCrosses(bounds, _vertices[i], _vertices[i + 1]))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// True when every vertex lies inside the bounds (then so does every segment).
        /// </summary>
        public override bool IsCompletelyInside(Bounds bounds)
        {
            if (IsEmpty())
            {
                return false;
            }
            for (int i = 0; i < _vertices.Count; i++)
            {
                if (!_vertices[i].IsCompletelyInside(bounds))
                {
                    return false;
                }
            }
            return true;
        }

        public override List<XY> AsPoints()
        {
            List<XY> r = new List<XY>();
            for (int i = 0; i < _vertices.Count; i++)
            {
                r.Add(new XY(_vertices[i].X, _vertices[i].Y));
            }
            return r;
        }

        /// <summary>
        /// Each vertex takes one entry, in order; returns the index after the last one taken.
        /// </summary>
        public override int SaveObliqueCoordinates(List<XY> obliqueCoordinates, int startIndex)
        {
            int r = startIndex;
            for (int i = 0; i < _vertices.Count; i++)
            {
                r = _vertices[i].SaveObliqueCoordinates(obliqueCoordinates, r);
            }
            UpdateCentroid(false, true);
            return r;
        }

        /// <summary>
        /// Returns a projected copy and leaves this line unchanged.
        /// </summary>
        public override Geometry Project(ProjectionConverter prjConverter)
        {
            List<Point> vertices = new List<Point>();
            for (int i = 0; i < _vertices.Count; i++)
            {
                vertices.Add((Point)_vertices[i].Project(prjConverter));
            }
            LineString line = new LineString(vertices);
            line.FID = FID;
            return line;
        }

        /// <summary>
        /// Projects in place. If a vertex fails, false is returned and the vertices already
        /// projected stay so.
        /// </summary>
        public override bool ProjectAnUpdate(ProjectionConverter prjConverter)
        {
            for (int i = 0; i < _vertices.Count; i++)
            {
                if (!_vertices[i].ProjectAnUpdate(prjConverter))
                {
                    return false;
                }
            }
            UpdateBounds();
            UpdateCentroid(true, true);
            return true;
        }

        public override void TransformToDiscreteImage(DiscreteImageInfo discreteImageInfo, bool precise)
        {
            for (int i = 0; i < _vertices.Count; i++)
            {
                _vertices[i].TransformToDiscreteImage(discreteImageInfo, precise);
            }
            // World coordinates are untouched, so only the oblique centroid is recalculated.
            UpdateCentroid(false, true);
        }

        public override Point Centroid
        {
            get { return _centroid; }
        }

        /// <summary>
        /// The centroid is the vertex average, as for Polygon: a closing vertex that repeats the
        /// first is not counted twice. The oblique values are rounded to int.
        /// </summary>
        public override void UpdateCentroid(bool calculateWorldCentroid, bool calculateObliqueCentroid)
        {
            if (IsEmpty())
            {
                _centroid = new Point(0, 0, -9999, -9999);
                return;
            }
            double x = 0;
            double y = 0;
            double obliqueX = 0;
            double obliqueY = 0;
            int count = _vertices.Count;
            if (count > 1 && _vertices[count - 1].X == _vertices[0].X && _vertices[count - 1].Y == _vertices[0].Y) count--;
            for (int i = 0; i < count; i++)
            {
                x += _vertices[i].X;
                y += _vertices[i].Y;
                obliqueX += _vertices[i].ObliqueX;
                obliqueY += _vertices[i].ObliqueY;
            }
            if (calculateWorldCentroid)
            {
                _centroid.X = x / count;
                _centroid.Y = y / count;
            }
            if (calculateObliqueCentroid)
            {
                _centroid.ObliqueX = Convert.ToInt32(obliqueX / count);
                _centroid.ObliqueY = Convert.ToInt32(obliqueY / count);
            }
        }

        /// <summary>
        /// Returns the 1-based index of the end vertex of the first segment hit at (x, y), or -1
        /// if none is hit.
        /// </summary>
        internal int FindLastIndexOfLineSegment(MapMode mapMode, double x, double y)
        {
            for (int i = 0; i < _vertices.Count - 1; i++)
            {
                LineString segment = new LineString(new List<Point> { _vertices[i], _vertices[i + 1] });
                if (Utils.GeometryUtils.Intersects(segment, x, y, mapMode))
                {
                    return i + 1;
                }
            }
            return -1;
        }

        public override Bounds Bounds
        {
            get { return InternalBounds; }
        }

        #endregion

        private static double Distance(double x0, double y0, double x1, double y1)
        {
            double dx = x1 - x0;
            double dy = y1 - y0;
            return Math.Sqrt(dx * dx + dy * dy);
        }

        /// <summary>
        /// Clips the segment a-b against the bounds (Liang-Barsky); true when some part remains.
        /// </summary>
        private static bool SegmentCrosses(Bounds bounds, Point a, Point b)
        {
            double dx = b.X - a.X;
            double dy = b.Y - a.Y;
            double t0 = 0;
            double t1 = 1;
            double[] p = { -dx, dx, -dy, dy };
            double[] q = { a.X - bounds.Left, bounds.Right - a.X, a.Y - bounds.Bottom, bounds.Top - a.Y };
            for (int i = 0; i < 4; i++)
            {
                if (p[i] == 0)
                {
                    if (q[i] < 0) return false;
                }
                else
                {
                    double t = q[i] / p[i];
                    if (p[i] < 0) t0 = Math.Max(t0, t);
                    else t1 = Math.Min(t1, t);
                    if (t0 > t1) return false;
                }
            }
            return true;
        }
    }
}

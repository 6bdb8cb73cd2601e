/*
 * Holds an axis-aligned rectangle as left, bottom, right and top coordinates, and converts it
 * between coordinate systems. The four-value constructor and the Expand methods grow the box
 * outward from a single point, so corners can be supplied in any order and still come out ordered.
 * Intersection tests, expansion, the BBOX string and the projection methods all read the four
 * private fields directly. Each projection method converts corners through ProjectionConverter and
 * returns a new Bounds built from the converted extremes, leaving this instance unchanged.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Globalization;
using Mivolor.Controls.Projections;

namespace Fentafen.Mivolor
{
    [Serializable]
    public class Bounds
    {
        /// <summary>
        /// Edges are private and change only through the constructors, GetExpandedBounds (which
        /// works on a copy) and the Expand methods.
        /// </summary>
        private double _left;
        private double _right;
        private double _top;
        private double _bottom;

        /// <summary>
        /// Leaves all four edges at 0, a point at the origin, so a later Expand(x, y) grows from
        /// the origin rather than from the first point added.
        /// </summary>
        public Bounds()
        {
        }

        /// <summary>
        /// Starts as the single point (x0, y0) and lets Expand take in the second corner, so the
        /// edges come out ordered whatever the corner order. For example, (5, 2, 1, 8) gives left
        /// 1, right 5, bottom 2 and top 8.
        /// </summary>
        public Bounds(double x0, double y0, double x1, double y1)
        {
            _left = x0;
            _bottom = y0;
            _right = x0;
            _top = y0;
            Expand(x1, y1);
        }

        /// <summary>
        /// Gives a zero-size box: Width and Height are 0, and the point overload of Intersects is
        /// never true for it because it uses strict comparisons.
        /// </summary>
        public Bounds(double x, double y)
        {
            _left = x;
            _bottom = y;
            _right = x;
            _top = y;
        }

        /// <summary>
        /// Copies the four edges, so the two instances change independently afterwards. A null
        /// argument throws NullReferenceException.
        /// </summary>
        public Bounds(Bounds bounds)
        {
            _left = bounds._left;
            _bottom = bounds._bottom;
            _right = bounds._right;
            _top = bounds._top;
        }

        public double Left
        {
            get { return _left; }
        }

        public double Right
        {
            get { return _right; }
        }

        public double Top
        {
            get { return _top; }
        }

        public double Bottom
        {
            get { return _bottom; }
        }

        public override string ToString()
        {
            return string.Format("left-bottom=({0},{1}) right-top=({2},{3})",
                                 _left.ToString(Util.NFormat),
                                 _bottom.ToString(Util.NFormat),
                                 _right.ToString(Util.NFormat),
                                 _top.ToString(Util.NFormat));
        }

        /// <summary>
        /// Order is left, bottom, right, top, the same as ToBBOX and the four-value constructor.
        /// </summary>
        public double[] ToArray()
        {
            return new double[]{_left, _bottom, _right, _top};
        }

        public string ToBBOX(int numberDecimalDigits)
        {
            // Building en-US with useUserOverride false keeps the machine's regional settings out
            // of the text, so the decimal separator is a period. Clearing the group separators
            // stops "N" from inserting commas: 1234.5 with 2 digits gives 1234.50, not 1,234.50.
            var nfi = new CultureInfo("en-US", false).NumberFormat;
            nfi.NumberDecimalDigits = numberDecimalDigits;
            nfi.CurrencyGroupSeparator = "";
            nfi.NumberGroupSeparator = "";
            return string.Format("{0},{1},{2},{3}",
                                 _left.ToString("N",nfi),
                                 _bottom.ToString("N", nfi),
                                 _right.ToString("N", nfi),
                                 _top.ToString("N", nfi));
        }

        /// <summary>
        /// Math.Abs keeps the width non-negative even if left exceeds right.
        /// </summary>
        public double Width
        {
            get { return Math.Abs(_right - _left); }
        }

        /// <summary>
        /// Gets the height.
        /// </summary>
        /// <value>
        /// The height.
        /// </value>
        public double Height
        {
            get { return Math.Abs(_top - _bottom); }
        }

        public XY Center
        {
            get { return new XY((_left + _right) / 2.0d, (_top + _bottom) / 2.0d); }
        }

        /// <summary>
        /// The comparisons are strict, so boxes that only share an edge still count as
        /// intersecting. For example, one whose left equals this right returns true. A null
        /// argument returns false rather than throwing.
        /// </summary>
        public bool Intersects(Bounds bounds)
        {
            if (bounds == null)
                return false;

            return !(bounds._left > _right ||
                     bounds._right < _left ||
                     bounds._bottom > _top ||
                     bounds._top < _bottom);
        }

        /// <summary>
        /// Strict comparisons exclude points lying exactly on the border, unlike the Bounds
        /// overload, which counts touching edges.
        /// </summary>
        internal bool Intersects(double x, double y)
        {
            return (y > _bottom && y < _top &&
                     x > _left && x < _right);
        }

        // Creates a copy of this Bounds that is expanded using a percent 
        // of its width and height
        public Bounds GetExpandedBounds(double percent)
        {
            // The percent is applied to each side, so the total size grows by twice that amount.
            // For example, width 10 with percent 10 gives deltax 1 and a new width of 12. A
            // negative percent shrinks the box.
            Bounds bounds = new Bounds(this);
            double deltax = Width * percent / 100.0d;
            double deltay = Height * percent / 100.0d;

            bounds._top = bounds._top + deltay;
            bounds._bottom = bounds._bottom - deltay;
            bounds._left = bounds._left - deltax;
            bounds._right = bounds._right + deltax;
            return bounds;
        }

        // Expand this Bounds if it doesn't entirely contain the input Bounds
        public void Expand(Bounds bounds)
        {
            // Each edge is compared on its own, so the result is the envelope of both boxes. The
            // argument must not be null, since its fields are read directly.
            if (_left > bounds._left)
                _left = bounds._left;

            if (_right < bounds._right)
                _right = bounds._right;

            if (_top < bounds._top)
                _top = bounds._top;

            if (_bottom > bounds._bottom)
                _bottom = bounds._bottom;
        }

        // Expand this Bounds if it doesn't entirely contain the input point
        internal void Expand(double x, double y)
        {
            // The point may move any of the four edges. A point already inside, or on the border,
            // leaves them all unchanged.
            if (_left > x)
                _left = x;

            if (_right < x)
                _right = x;

            if (_top < y)
                _top = y;

            if (_bottom > y)
                _bottom = y;
        }

        public Bounds WGS84BoundsToMsBounds()
        {
            // Only the lower-left and upper-right corners are converted. The four-value
            // constructor then orders the converted edges.
            ProjectionConverter proj = new ProjectionConverter(ProjectionOsr.WGS84LatLon, ProjectionOsr.SphericalMercator);
            var min = proj.convert(new double[] { _left, _bottom });
            var max = proj.convert(new double[] { _right, _top });
            return new Bounds(min[0], min[1], max[0], max[1]);
        }

        public Bounds MsBoundsToWGS84()
        {
            ProjectionConverter proj = new ProjectionConverter(ProjectionOsr.SphericalMercator, ProjectionOsr.WGS84LatLon);

            // All four corners are converted and the envelope is taken from their extremes. The
            // result therefore covers the whole converted rectangle even when the corners do not
            // map onto shared left/right or top/bottom values.
            List<double[]> points = new List<double[]>();
            points.Add(new double[] { _left, _bottom });
            points.Add(new double[] { Left, _top });
            points.Add(new double[] { _right, _top });
            points.Add(new double[] { _right, _bottom });
            for (int c = 0; c < points.Count; c++)
            {
                points[c] = proj.convert(points[c]);
            }
            double l = points.Min(d => d[0]);
            double b = points.Min(d => d[1]);
            double r = points.Max(d => d[0]);
            double t = points.Max(d => d[1]);

            return new Bounds(l, b, r, t);
        }

        /// <summary>
        /// Accepts "EPSG:nnnn" or a bare number. If parsing fails, epsg stays 0 and is still passed
        /// to the ProjectionOsr constructor.
        /// </summary>
        public Bounds MsBoundsToLocalCRS(string crs)
        {

            int epsg = 0;

            // The number is read by skipping the first five characters, which removes the prefix
            // when the text starts with "EPSG:".
            if (crs.ToUpper().IndexOf("EPSG:") > -1)
                int.TryParse(crs.Substring(5), out epsg);
            else
                int.TryParse(crs, out epsg);

            int sphericalMercator = 3785;

            ProjectionOsr from = new ProjectionOsr(ProjectionOsr.DefType.EPSG, epsg.ToString());
            ProjectionOsr to = new ProjectionOsr(ProjectionOsr.DefType.EPSG, sphericalMercator.ToString());//sph_mer
            // The converter runs from EPSG 3785 to the parsed code, so this instance's coordinates
            // are read as spherical Mercator and returned in the local system.
            ProjectionConverter proj = new ProjectionConverter(to, from);
            List<double[]> points = new List<double[]>();
            points.Add(new double[] { _left, _bottom });
            points.Add(new double[] { Left, _top });
            points.Add(new double[] { _right, _top });
            points.Add(new double[] { _right, _bottom });
            for (int c = 0; c < points.Count; c++)
            {
                points[c] = proj.convert(points[c]);

                // If any corner converts to an infinite or NaN coordinate, the method stops at
                // once and returns the fixed box (0, 0, 1, 1) instead of an envelope.
                if (double.IsInfinity(points[c][0])
                    || double.IsInfinity(points[c][1])
                    || double.IsNaN(points[c][0])
                    || double.IsNaN(points[c][1]))
                {
                    return new Bounds(0, 0, 1, 1);
                }
            }
            // The envelope is taken over all four converted corners, as in MsBoundsToWGS84.
            double l = points.Min(d => d[0]);
            double b = points.Min(d => d[1]);
            double r = points.Max(d => d[0]);
            double t = points.Max(d => d[1]);

            return new Bounds(l, b, r, t);
        }

        public Bounds LocalBoundsToMsBounds(string crs)
        {
            int epsg = 0;

            if (crs.ToUpper().IndexOf("EPSG:") > -1)
                int.TryParse(crs.Substring(5), out epsg);
            else
                int.TryParse(crs, out epsg);

            int sphericalMercator = 3785;

            ProjectionOsr from = new ProjectionOsr(ProjectionOsr.DefType.EPSG, epsg.ToString());
            ProjectionOsr to = new ProjectionOsr(ProjectionOsr.DefType.EPSG, sphericalMercator.ToString());//sph_mer
            // Follows the same steps as MsBoundsToLocalCRS with the converter direction reversed,
            // from the parsed code into EPSG 3785. It returns the same (0, 0, 1, 1) box when a
            // corner does not convert to a finite value.
            ProjectionConverter proj = new ProjectionConverter(from, to);
            List<double[]> points = new List<double[]>();
            points.Add(new double[] { _left, _bottom });
            points.Add(new double[] { Left, _top });
            points.Add(new double[] { _right, _top });
            points.Add(new double[] { _right, _bottom });
            for (int c = 0; c < points.Count; c++)
            {
                points[c] = proj.convert(points[c]);

                if (double.IsInfinity(points[c][0])
                    || double.IsInfinity(points[c][1])
                    || double.IsNaN(points[c][0])
                    || double.IsNaN(points[c][1]))
                {
                    return new Bounds(0, 0, 1, 1);
                }
            }
            double l = points.Min(d => d[0]);
            double b = points.Min(d => d[1]);
            double r = points.Max(d => d[0]);
            double t = points.Max(d => d[1]);

            return new Bounds(l, b, r, t);
        }
    }
}

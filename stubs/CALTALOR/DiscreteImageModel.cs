// Stand-in for the discrete (oblique) images of the native engine "QUAVENIA" of the imaging SDK
// (CALTALOR), which can't be had. Each image is a pinhole camera over flat ground (elevation 0):
// 1000 m up, tilted 45 degrees towards its orientation (straight down for ortho), 4096 x 3072
// pixels. Images lie on a 200 m grid of spherical mercator, so the image found around a point is
// the one aimed at the centre of that point's cell. Transforms and measures are computed from this
// camera for the inputs given; distances are ground metres.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;

namespace CALTALOR
{
    internal class DiscreteImageModel
    {
        private const double CELL = 200;
        private const double ALTITUDE = 1000;
        private const double FOCAL = 9428;
        internal const int COLS = 4096;
        internal const int ROWS = 3072;

        private readonly double _tx, _ty, _k;
        private readonly double[] _c, _r, _u, _d;
        internal readonly BLorientation Orientation;
        internal readonly Dictionary<string, object> Metadata = new Dictionary<string, object>();

        internal DiscreteImageModel(double mx, double my, BLorientation orientation, string date)
        {
            if (orientation == BLorientation.BL_ORIENTATION_ANY || orientation == BLorientation.BLOR_BOTH)
                orientation = BLorientation.BLO_North;
            Orientation = orientation;
            long ix = (long)Math.Floor(mx / CELL), iy = (long)Math.Floor(my / CELL);
            _tx = (ix + 0.5) * CELL;
            _ty = (iy + 0.5) * CELL;
            double lon, lat;
            QuaveniaEngine.FromMercator("EPSG:4326", _tx, _ty, out lon, out lat);
            _k = Math.Cos(lat * Math.PI / 180);

            // Camera axes in the local frame (east, north, up) around the aimed point: d looks
            // forward, r is the image's right and u its up.
            bool ortho = orientation == BLorientation.BLO_Chords;
            double azimuth = orientation == BLorientation.BLO_East ? 90 : orientation == BLorientation.BLO_South ? 180 : orientation == BLorientation.BLO_West ? 270 : 0;
            double a = azimuth * Math.PI / 180, t = ortho ? 0 : Math.PI / 4;
            _d = new double[] { Math.Sin(a) * Math.Sin(t), Math.Cos(a) * Math.Sin(t), -Math.Cos(t) };
            _r = new double[] { Math.Cos(a), -Math.Sin(a), 0 };
            _u = Cross(_r, _d);
            _c = new double[] { -Math.Sin(a) * ALTITUDE * Math.Tan(t), -Math.Cos(a) * ALTITUDE * Math.Tan(t), ALTITUDE };

            string side = ortho ? "O" : "NESW".Substring((int)azimuth / 90, 1);
            string id = string.Format(CultureInfo.InvariantCulture, "{0}_{1}_{2}", side, ix, iy);
            Metadata["ID"] = id;
            Metadata["QTreeKey"] = id;
            Metadata["ImageNameOrg"] = id;
            Metadata["Date"] = date ?? string.Empty;
            Metadata["Orientation"] = orientation;
            Metadata["ImageCols"] = COLS;
            Metadata["ImageRows"] = ROWS;
            Metadata["CenterLon"] = lon;
            Metadata["CenterLat"] = lat;
            Metadata["GSD"] = ALTITUDE / Math.Cos(t) / FOCAL;
            Metadata["Bearing"] = azimuth;
            Metadata["Declin"] = t * 180 / Math.PI;
            Metadata["Alt"] = ALTITUDE;
            Metadata["Elevation"] = 0.0;
            Metadata["FocalLen"] = FOCAL;
            Metadata["PPx"] = COLS / 2.0;
            Metadata["PPy"] = ROWS / 2.0;
            Metadata["Camera"] = side[0];
            Metadata["UtmZone"] = (int)Math.Floor((lon + 180) / 6) + 1;
            Metadata["UtmNorth"] = lat >= 0;
            double[] camera = ToGeographic(_c[0], _c[1]);
            Metadata["CameraLon"] = camera[0];
            Metadata["CameraLat"] = camera[1];
            string[] corners = { "UL", "UR", "LL", "LR" };
            for (int i = 0; i < 4; i++)
            {
                double[] ground = ToGround(i % 2 == 0 ? 0 : COLS, i < 2 ? 0 : ROWS, 0);
                double[] corner = ToGeographic(ground[0], ground[1]);
                Metadata[corners[i] + "x"] = corner[0];
                Metadata[corners[i] + "y"] = corner[1];
            }
            double[] selected = ToPixel(new double[] { (mx - _tx) * _k, (my - _ty) * _k, 0 });
            Metadata["SelectedPixelX"] = selected[0];
            Metadata["SelectedPixelY"] = selected[1];
        }

        #region Camera

        /// <summary>Pixel of a local point (east, north, up), or null behind the camera.</summary>
        private double[] ToPixel(double[] p)
        {
            double[] v = { p[0] - _c[0], p[1] - _c[1], p[2] - _c[2] };
            double depth = Dot(v, _d);
            if (depth <= 0)
                return null;
            return new double[] { COLS / 2.0 + FOCAL * Dot(v, _r) / depth, ROWS / 2.0 - FOCAL * Dot(v, _u) / depth };
        }

        /// <summary>Ray from the camera through a pixel.</summary>
        private double[] Ray(double col, double row)
        {
            double x = (col - COLS / 2.0) / FOCAL, y = (ROWS / 2.0 - row) / FOCAL;
            return new double[] { _d[0] + x * _r[0] + y * _u[0], _d[1] + x * _r[1] + y * _u[1], _d[2] + x * _r[2] + y * _u[2] };
        }

        /// <summary>Local point where a pixel's ray meets the level z, or null when it never does.</summary>
        private double[] ToGround(double col, double row, double z)
        {
            double[] ray = Ray(col, row);
            double s = (z - _c[2]) / ray[2];
            if (ray[2] >= 0 || s <= 0)
                return null;
            return new double[] { _c[0] + s * ray[0], _c[1] + s * ray[1], z };
        }

        private double[] ToGeographic(double east, double north)
        {
            double lon, lat;
            QuaveniaEngine.FromMercator("EPSG:4326", _tx + east / _k, _ty + north / _k, out lon, out lat);
            return new double[] { lon, lat };
        }

        private static bool Inside(double col, double row)
        {
            return col >= 0 && col <= COLS && row >= 0 && row <= ROWS;
        }

        private static double Dot(double[] a, double[] b) { return a[0] * b[0] + a[1] * b[1] + a[2] * b[2]; }

        private static double[] Cross(double[] a, double[] b)
        {
            return new double[] { a[1] * b[2] - a[2] * b[1], a[2] * b[0] - a[0] * b[2], a[0] * b[1] - a[1] * b[0] };
        }

        #endregion

        #region Transforms

        /// <summary>
        /// Transforms pairs in place: pixels to world points, or world points to pixels. The 3D
        /// direction places world points at the height of the terrain, which in this engine is
        /// the level ground, so it gives what the plain direction gives. A pixel outside the image
        /// still gets the ground point of its ray, reported as not accurate, since the image does
        /// not show it; a point the camera cannot see fails the whole call.
        /// </summary>
        internal BLerror TransformPoints(double[] values, NatBDiscreteImage.BLtransformationDirection direction, string crs)
        {
            if (values.Length % 2 != 0)
                return BLerror.BL_ERROR_CRITICAL_ERROR;
            BLerror result = BLerror.BL_SUCCESS;
            for (int i = 0; i < values.Length; i += 2)
            {
                if (direction == NatBDiscreteImage.BLtransformationDirection.BL_TO_WORLD)
                {
                    double[] ground = ToGround(values[i], values[i + 1], 0);
                    if (!Inside(values[i], values[i + 1]))
                        result = BLerror.BL_ERROR_NOT_ACCURATE;
                    if (ground == null || !QuaveniaEngine.FromMercator(crs, _tx + ground[0] / _k, _ty + ground[1] / _k, out values[i], out values[i + 1]))
                        return BLerror.BL_ERROR_NOT_FOUND;
                }
                else
                {
                    double mx, my;
                    if (!QuaveniaEngine.ToMercator(crs, values[i], values[i + 1], out mx, out my))
                        return BLerror.BL_ERROR_NOT_FOUND;
                    double[] pixel = ToPixel(new double[] { (mx - _tx) * _k, (my - _ty) * _k, 0 });
                    if (pixel == null)
                        return BLerror.BL_ERROR_NOT_FOUND;
                    values[i] = pixel[0];
                    values[i + 1] = pixel[1];
                }
            }
            return result;
        }

        #endregion

        #region Measures

        /// <summary>Ground point (east, north) of each pixel pair, or null when one is not on the ground.</summary>
        private List<double[]> Ground(double[] pixels)
        {
            List<double[]> points = new List<double[]>();
            for (int i = 0; i + 1 < pixels.Length; i += 2)
            {
                double[] g = ToGround(pixels[i], pixels[i + 1], 0);
                if (g == null)
                    return null;
                points.Add(g);
            }
            return points;
        }

        internal BLerror CalculateArea(out double area, double[] pixels)
        {
            area = double.NaN;
            List<double[]> p = Ground(pixels);
            if (p == null || p.Count < 3)
                return BLerror.BL_ERROR_NOT_FOUND;
            double sum = 0;
            for (int i = 0; i < p.Count; i++)
            {
                double[] a = p[i], b = p[(i + 1) % p.Count];
                sum += a[0] * b[1] - b[0] * a[1];
            }
            area = Math.Abs(sum) / 2;
            return BLerror.BL_SUCCESS;
        }

        internal BLerror CalculateLength(out double length, double[] pixels)
        {
            length = double.NaN;
            List<double[]> p = Ground(pixels);
            if (p == null || p.Count < 2)
                return BLerror.BL_ERROR_NOT_FOUND;
            length = 0;
            for (int i = 1; i < p.Count; i++)
                length += Math.Sqrt(Math.Pow(p[i][0] - p[i - 1][0], 2) + Math.Pow(p[i][1] - p[i - 1][1], 2));
            return BLerror.BL_SUCCESS;
        }

        internal BLerror CalculateBearing(out double bearing, double x1, double y1, double x2, double y2)
        {
            bearing = double.NaN;
            List<double[]> p = Ground(new double[] { x1, y1, x2, y2 });
            if (p == null)
                return BLerror.BL_ERROR_NOT_FOUND;
            bearing = (Math.Atan2(p[1][0] - p[0][0], p[1][1] - p[0][1]) * 180 / Math.PI + 360) % 360;
            return BLerror.BL_SUCCESS;
        }

        /// <summary>
        /// Height of the vertical segment whose foot, on the ground, is seen at (x1, y1) and whose
        /// top is seen at (x2, y2): the point of the vertical through the foot nearest the top's ray.
        /// </summary>
        internal BLerror CalculateHeight(out double height, double x1, double y1, double x2, double y2)
        {
            height = double.NaN;
            double[] foot = ToGround(x1, y1, 0);
            if (foot == null)
                return BLerror.BL_ERROR_NOT_FOUND;
            double[] ray = Ray(x2, y2);
            double[] w = { foot[0] - _c[0], foot[1] - _c[1], foot[2] - _c[2] };
            double b = ray[2], c = Dot(ray, ray), denominator = c - b * b;
            if (denominator < 1e-12)
                return BLerror.BL_ERROR_NOT_ACCURATE;
            height = (b * Dot(ray, w) - c * w[2]) / denominator;
            return BLerror.BL_SUCCESS;
        }

        internal BLerror CalculateElevation(out double elevation, double x, double y)
        {
            elevation = double.NaN;
            if (ToGround(x, y, 0) == null)
                return BLerror.BL_ERROR_NOT_FOUND;
            elevation = 0;
            return BLerror.BL_SUCCESS;
        }

        /// <summary>
        /// Angle (radians) to the image's x axis of a vertical line standing at the pixel.
        /// </summary>
        internal BLerror CalculateHeightMeasuringAngle(out double angle, double x, double y)
        {
            angle = double.NaN;
            double[] foot = ToGround(x, y, 0);
            if (foot == null)
                return BLerror.BL_ERROR_NOT_FOUND;
            double[] bottom = ToPixel(foot), top = ToPixel(new double[] { foot[0], foot[1], 1 });
            if (bottom == null || top == null)
                return BLerror.BL_ERROR_NOT_FOUND;
            angle = Math.Atan2(top[1] - bottom[1], top[0] - bottom[0]);
            return BLerror.BL_SUCCESS;
        }

        /// <summary>
        /// Ground length between two pixels; on flat ground the pixel polyline between them is the
        /// straight line, given by its two ends.
        /// </summary>
        internal BLerror CalculateGroundLength(out double length, out double[] polyline, double inix, double iniy, double dstx, double dsty)
        {
            polyline = new double[] { inix, iniy, dstx, dsty };
            return CalculateLength(out length, polyline);
        }

        #endregion

        #region Imagery

        /// <summary>
        /// Draws tile (x, y) of the image at a zoom (size divided by 2^zoom): a grid with the image
        /// ID and the tile key written on it; null outside the image. Every tile is 256 pixels
        /// square; past the image's right and bottom edges it is transparent.
        /// </summary>
        internal Bitmap DrawTile(int zoom, int x, int y, string overlay)
        {
            int width = (int)Math.Ceiling(COLS / Math.Pow(2, zoom)), height = (int)Math.Ceiling(ROWS / Math.Pow(2, zoom));
            if (zoom < 0 || x < 0 || y < 0 || x * 256 >= width || y * 256 >= height)
                return null;
            Bitmap bitmap = new Bitmap(256, 256);
            using (Graphics g = Graphics.FromImage(bitmap))
            {
                Rectangle inside = new Rectangle(0, 0, Math.Min(256, width - x * 256), Math.Min(256, height - y * 256));
                g.SetClip(inside);
                using (Brush background = new SolidBrush(Color.FromArgb(176, 176, 160 + 16 * (int)Orientation)))
                    g.FillRectangle(background, inside);
                using (Pen grid = new Pen(Color.FromArgb(128, 64, 64, 64)))
                    for (int i = 64; i < 256; i += 64)
                    {
                        g.DrawLine(grid, i, 0, i, 256);
                        g.DrawLine(grid, 0, i, 256, i);
                    }
                g.DrawRectangle(Pens.Black, 0, 0, inside.Width - 1, inside.Height - 1);
                QuaveniaEngine.DrawLabel(g, Brushes.Black, (string)Metadata["ID"], string.Format("z:{0} x:{1} y:{2}", zoom, x, y), overlay ?? "");
            }
            return bitmap;
        }

        internal Bitmap DrawThumbnail()
        {
            Bitmap bitmap = new Bitmap(COLS / 16, ROWS / 16);
            using (Graphics g = Graphics.FromImage(bitmap))
            {
                g.Clear(Color.FromArgb(176, 176, 160 + 16 * (int)Orientation));
                QuaveniaEngine.DrawLabel(g, Brushes.Black, (string)Metadata["ID"]);
            }
            return bitmap;
        }

        /// <summary>
        /// Draws the area of the given size centred on a world point, with a cross at the centre.
        /// </summary>
        internal BLerror DrawArea(out Bitmap bitmap, double x, double y, string crs, int width, int height, int zoom, string overlay)
        {
            bitmap = null;
            double[] centre = { x, y };
            BLerror err = TransformPoints(centre, NatBDiscreteImage.BLtransformationDirection.BL_TO_DISCRETE_IMAGE, crs);
            if (err != BLerror.BL_SUCCESS)
                return err;
            bitmap = new Bitmap(width, height);
            using (Graphics g = Graphics.FromImage(bitmap))
            {
                g.Clear(Color.FromArgb(176, 176, 160 + 16 * (int)Orientation));
                g.DrawLine(Pens.Red, width / 2 - 8, height / 2, width / 2 + 8, height / 2);
                g.DrawLine(Pens.Red, width / 2, height / 2 - 8, width / 2, height / 2 + 8);
                QuaveniaEngine.DrawLabel(g, Brushes.Black, (string)Metadata["ID"],
                    string.Format(CultureInfo.InvariantCulture, "{0:0} {1:0} z:{2}", centre[0], centre[1], zoom), overlay ?? "");
            }
            return BLerror.BL_SUCCESS;
        }

        /// <summary>
        /// Sends the copyright and, when the image has a date, its dates range.
        /// </summary>
        internal void GetDataInformation(BAttributesReceiver receiver)
        {
            receiver.SetAttribute("copyright", new string[] { "QUAVENIA stand-in imagery " + Metadata["ID"] });
            string date = (string)Metadata["Date"];
            if (date.Length > 0)
                receiver.SetAttribute("dates-range", new string[] { date, date });
        }

        #endregion
    }
}

// Stand-in for the native engine "QUAVENIA" of the imaging SDK (CALTALOR), which can't be had: a
// plain C# engine behind NatQUAVENIA, QUAVENIA and BDataLoader.
// - Licences: every licence is refused (a non-success result for each one, and no expiry date),
//   so a licensed local library ("blomlib:") never opens. No key, setting or date changes that.
// - A server account ("blomurbex3dserver:user:password[@server=...]") signs in as a sign-in
//   stand-in does: any account with a user and a password is accepted.
// - Imagery is drawn from the requested coordinates; each discrete image has a simple camera
//   model (DiscreteImageModel.cs) from which transforms and measures are computed.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace CALTALOR
{
    internal static class QuaveniaEngine
    {
        internal const string DATASOURCE_SERVER = "blomurbex3dserver:";
        internal const string DATASOURCE_LIBRARY = "blomlib:";
        private const double EARTH_RADIUS = 6378137.0;

        #region Licences

        /// <summary>
        /// Refuses every licence of the file: each non-empty line is one licence, and each gets a
        /// non-success result and no expiry date.
        /// </summary>
        internal static BLerror AddLicenseFile(string path, BAttributesReceiver receiver)
        {
            if (!File.Exists(path))
                return BLerror.BL_ERROR_NOT_FOUND;
            foreach (string line in File.ReadAllLines(path))
            {
                if (line.Length == 0)
                    continue;
                receiver.SetAttribute("result", new int[] { (int)BLerror.BL_ERROR_UNSPECIFIED });
            }
            return BLerror.BL_ERROR_UNSPECIFIED;
        }

        /// <summary>
        /// The engine registers no licence, since it accepts none, so there is nothing to forget.
        /// </summary>
        internal static void ClearAllLicenses()
        {
        }

        internal static string GetMachineID()
        {
            using (MD5 md5 = MD5.Create())
            {
                byte[] hash = md5.ComputeHash(Encoding.UTF8.GetBytes(Environment.MachineName));
                return BitConverter.ToString(hash, 0, 8).Replace("-", "");
            }
        }

        #endregion

        #region Data sources

        /// <summary>
        /// Signs in to a data source. Returns the account name of a server data source.
        /// </summary>
        internal static BLerror OpenDataSource(string dataSource, out string account)
        {
            account = null;
            if (dataSource == null)
                return BLerror.BL_ERROR_NOT_FOUND;
            string lower = dataSource.ToLowerInvariant();
            if (lower.StartsWith(DATASOURCE_LIBRARY))
            {
                // A local library opens only under a valid licence, and this engine accepts none.
                return BLerror.BL_ERROR_UNSPECIFIED;
            }
            if (!lower.StartsWith(DATASOURCE_SERVER))
                return BLerror.BL_ERROR_NOT_FOUND;
            // user:password, optionally followed by @server=...@auth=...@base=...
            string credentials = dataSource.Substring(DATASOURCE_SERVER.Length).Split('@')[0];
            int colon = credentials.IndexOf(':');
            if (colon <= 0 || colon == credentials.Length - 1)
                return BLerror.BL_ERROR_NOT_INITIALIZED;
            account = credentials.Substring(0, colon);
            return BLerror.BL_SUCCESS;
        }

        #endregion

        #region Coordinate systems

        /// <summary>
        /// Converts a point of the given system ("EPSG:n": spherical mercator or WGS84 lon/lat) to
        /// spherical mercator; false for any other system.
        /// </summary>
        internal static bool ToMercator(string crs, double x, double y, out double mx, out double my)
        {
            mx = x;
            my = y;
            switch (EpsgCode(crs))
            {
                case 3785: case 3857: case 900913: case 102100: case 102113:
                    return true;
                case 4326:
                    mx = EARTH_RADIUS * x * Math.PI / 180;
                    my = EARTH_RADIUS * Math.Log(Math.Tan(Math.PI / 4 + y * Math.PI / 360));
                    return true;
            }
            return false;
        }

        internal static bool FromMercator(string crs, double mx, double my, out double x, out double y)
        {
            x = mx;
            y = my;
            switch (EpsgCode(crs))
            {
                case 3785: case 3857: case 900913: case 102100: case 102113:
                    return true;
                case 4326:
                    x = mx / EARTH_RADIUS * 180 / Math.PI;
                    y = (2 * Math.Atan(Math.Exp(my / EARTH_RADIUS)) - Math.PI / 2) * 180 / Math.PI;
                    return true;
            }
            return false;
        }

        private static int EpsgCode(string crs)
        {
            int code;
            if (crs != null && crs.StartsWith("EPSG:", StringComparison.OrdinalIgnoreCase)
                && int.TryParse(crs.Substring(5), out code))
                return code;
            return -1;
        }

        #endregion

        #region Ortho tiles

        /// <summary>
        /// Draws the 256-pixel ortho tile of a quadtree key (one digit 0-3 per zoom level): a grid
        /// with the key written on it; an overlay tile is transparent but for its frame and text.
        /// </summary>
        internal static BLerror DrawOrthoTile(out Bitmap image, string quadTreeKey, string layer, BLorientation orientation, bool overlay)
        {
            image = null;
            if (string.IsNullOrEmpty(quadTreeKey) || quadTreeKey.Trim('0', '1', '2', '3').Length > 0)
                return BLerror.BL_ERROR_NOT_FOUND;
            image = new Bitmap(256, 256);
            using (Graphics g = Graphics.FromImage(image))
            {
                if (!overlay)
                {
                    int shade = 160 + 8 * (quadTreeKey[quadTreeKey.Length - 1] - '0');
                    g.Clear(Color.FromArgb(shade, shade + 16, shade));
                    using (Pen grid = new Pen(Color.FromArgb(128, 96, 96, 96)))
                        for (int i = 32; i < 256; i += 32)
                        {
                            g.DrawLine(grid, i, 0, i, 256);
                            g.DrawLine(grid, 0, i, 256, i);
                        }
                }
                g.DrawRectangle(overlay ? Pens.Red : Pens.Black, 0, 0, 255, 255);
                DrawLabel(g, overlay ? Brushes.Red : Brushes.Black, quadTreeKey, orientation + (layer == null ? "" : " " + layer));
            }
            return BLerror.BL_SUCCESS;
        }

        /// <summary>
        /// The map loads its tiles on several threads, and GDI+ on Mono draws text through pango and
        /// cairo, which crash when two threads draw text at once: one label is drawn at a time.
        /// </summary>
        private static readonly object _labelLock = new object();

        internal static void DrawLabel(Graphics g, Brush brush, params string[] lines)
        {
            lock (_labelLock)
                using (Font font = new Font(FontFamily.GenericSansSerif, 9f))
                    g.DrawString(string.Join("\n", lines), font, brush, new RectangleF(4, 4, 248, 248));
        }

        #endregion

        #region Discrete images

        private static readonly Dictionary<int, DiscreteImageModel> _images = new Dictionary<int, DiscreteImageModel>();
        private static readonly Dictionary<int, int> _references = new Dictionary<int, int>();
        private static int _nextHandle = 1;

        /// <summary>
        /// Finds the discrete image seen in the given orientation around a world point and returns
        /// a handle with one reference, which the caller releases.
        /// </summary>
        internal static BLerror OpenDiscreteImage(out int handle, double x, double y, string crs, BLorientation orientation, string date)
        {
            handle = -1;
            double mx, my;
            if (!ToMercator(crs, x, y, out mx, out my))
                return BLerror.BL_ERROR_UNSPECIFIED;
            DiscreteImageModel model = new DiscreteImageModel(mx, my, orientation, date);
            lock (_images)
            {
                handle = _nextHandle++;
                _images.Add(handle, model);
                _references.Add(handle, 1);
            }
            return BLerror.BL_SUCCESS;
        }

        internal static DiscreteImageModel Image(int handle)
        {
            lock (_images)
                return _images[handle];
        }

        internal static void AddReference(int handle)
        {
            lock (_images)
                _references[handle]++;
        }

        internal static void Release(int handle)
        {
            lock (_images)
            {
                if (--_references[handle] == 0)
                {
                    _references.Remove(handle);
                    _images.Remove(handle);
                }
            }
        }

        #endregion
    }
}

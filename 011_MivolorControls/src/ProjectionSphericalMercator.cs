/*
 * Converts between spherical Mercator coordinates and pixel coordinates at a zoom level, where
 * each level halves the metres per pixel. It also turns a tile quadkey into the Mercator
 * coordinates of that tile's top-left corner.
 */
using System;

namespace Mivolor.Controls
{
    public class ProjectionSphericalMercator
    {
        /*
         * http://msdn.microsoft.com/en-us/library/bb259689.aspx
         * */
        public const double EarthRadius = 6378137;
        public const int ZoomL0 = 0;
        public const double ResolutionL0 = 156543.0339;
        public const double OffsetX = 20037508.34;
        public const double OffsetY = 20037508.34;

        /// <summary>
        /// The pixel origin is the top-left corner: at zoom 0, pixel (0,0) maps to (-OffsetX,
        /// OffsetY). Pixel Y grows downward while Mercator Y grows upward.
        /// </summary>
        public static XY FromPixel(int zoom, XY p)
        {
            double resolution = ResolutionL0 * Math.Pow(2, -zoom);
            double xx = -OffsetX + p.X * resolution;
            double yy = OffsetY - p.Y * resolution;
            return new XY(xx, yy);
        }

        /// <summary>
        /// Inverse of FromPixel for the same zoom; the results are fractional pixels.
        /// </summary>
        public static XY ToPixel(int zoom, XY p)
        {
            double resolution = ResolutionL0 * Math.Pow(2, -zoom);
            double xx = (p.X + OffsetX) / resolution;
            double yy =  (OffsetY - p.Y)/ resolution;
            return new XY(xx, yy);
        }

        public static double getLevelMsResolution(int level) { //获取指定级别下该地图的地面像素单位分辨，即1像素多少米；
            // Rounded to 8 decimals, unlike the unrounded resolution used by FromPixel and
            // ToPixel.
            double mapresolution = Math.Round(ResolutionL0 * Math.Pow(2, -level), 8);
            return mapresolution;
        }

        /// <summary>
        /// Each digit picks a quadrant at its level, and tileX and tileY add up the pixel offset of
        /// the tile's top-left corner: 256 pixels shifted left by the number of levels below that
        /// digit. For example, "3" adds 256 to both, giving about (0, 0); an empty key gives
        /// (-OffsetX, OffsetY). Digits other than 1, 2 and 3 add nothing.
        /// </summary>
        public static double[] getTileCoorFromQuadKey(string quadKey) {
            char[] quadKeys = quadKey.ToCharArray();
            int levelOfdetail = quadKey.Length;
            double levelResolution = getLevelMsResolution(levelOfdetail);

            double[] tileVector = new double[2];
            int i;

            double tileX = 0;
            double tileY = 0;
            for (i = 0; i < levelOfdetail; i++)
            {
                int bit = 256 << (levelOfdetail - i - 1);
                int key = (int)(quadKeys[i]) - 48; //"0"~"9"的值是48~57
                switch (key)
                {
                    case 1:
                        tileX += bit;
                        break;
                    case 2:
                        tileY += bit;
                        break;
                    case 3:
                        tileX += bit;
                        tileY += bit;
                        break;
                    default:
                        break;
                }
            }

            tileVector[0] = levelResolution * tileX - OffsetX;
            tileVector[1] = OffsetY - levelResolution * tileY;

            return tileVector;
        }
    }
}

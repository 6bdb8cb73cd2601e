using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using Fentafen.Mivolor;
using Mivolor.Controls;
using Xunit;

namespace Mivolor.Tests
{
    /// <summary>
    /// GeoTIFFs read by RasterImageReader and written by RasterImageWriter (their GDAL paths, not
    /// the WPF ones), on images whose four quarters have different colours.
    /// </summary>
    public class RasterTests
    {
        static readonly Color[] Quarters = { Color.FromArgb(255, 0, 0), Color.FromArgb(0, 255, 0), Color.FromArgb(0, 0, 255), Color.FromArgb(255, 255, 255) };

        /// <summary>Top left red, top right green, bottom left blue, bottom right white.</summary>
        static Bitmap QuarterImage(int width, int height)
        {
            var bmp = new Bitmap(width, height, PixelFormat.Format24bppRgb);
            using (Graphics g = Graphics.FromImage(bmp))
            {
                for (int i = 0; i < 4; i++)
                {
                    using (var brush = new SolidBrush(Quarters[i]))
                        g.FillRectangle(brush, i % 2 * width / 2, i / 2 * height / 2, width / 2, height / 2);
                }
            }
            return bmp;
        }

        static void AssertQuarters(Bitmap bmp, int inset)
        {
            int w = bmp.Width - 1 - inset, h = bmp.Height - 1 - inset;
            Assert.Equal(Quarters[0].ToArgb(), bmp.GetPixel(inset, inset).ToArgb());
            Assert.Equal(Quarters[1].ToArgb(), bmp.GetPixel(w, inset).ToArgb());
            Assert.Equal(Quarters[2].ToArgb(), bmp.GetPixel(inset, h).ToArgb());
            Assert.Equal(Quarters[3].ToArgb(), bmp.GetPixel(w, h).ToArgb());
        }

        /// <summary>A 64 x 32 GeoTIFF of the quarter image with gdal_translate and its options.</summary>
        static string GeoTiff(string dir, string srs, string ullr, string options = "")
        {
            string png = Path.Combine(dir, "quarters.png"), tif = Path.Combine(dir, "quarters.tif");
            using (Bitmap bmp = QuarterImage(64, 32))
                bmp.Save(png, ImageFormat.Png);
            TestData.Gdal("gdal_translate", "-q -of GTiff " + options + " -a_srs " + srs + " -a_ullr " + ullr + " " + png + " " + tif);
            return tif;
        }

        [Fact]
        public void ReaderReadsAMercatorGeoTiff()
        {
            string tif = GeoTiff(TestData.NewFolder(), "EPSG:3857", "1000 2640 2280 2000");

            var reader = new RasterImageReader();
            reader.readImageProperties(tif);
            Assert.Equal(1000, reader.XUpperLeftCorner);
            Assert.Equal(2640, reader.YUpperLeftCorner);
            Assert.Equal(20, reader.XResolution);
            Assert.Equal(-20, reader.YResolution);
            Assert.Equal(64, reader.XRasterSize);
            Assert.Equal(32, reader.YRasterSize);
            // The file's EPSG 3857 is taken as the program's spherical Mercator, 3785.
            Assert.Equal(3785, reader.Projection.EPSG);
            // An image with no projection and no .prj beside it leaves Projection null.
            string plain = Path.Combine(Path.GetDirectoryName(tif), "plain.tif");
            TestData.Gdal("gdal_translate", "-q -of GTiff " + Path.ChangeExtension(tif, ".png") + " " + plain);
            var unprojected = new RasterImageReader();
            unprojected.readImageProperties(plain);
            Assert.Null(unprojected.Projection);

            Bitmap bmp = reader.readImage(tif, ProjectionOsr.SphericalMercator);
            Assert.Equal(new Size(64, 32), bmp.Size);
            AssertQuarters(bmp, 0);

            Assert.Equal(OperationResult.SUCCESS, RasterImageReader.checkProjection(tif, ProjectionOsr.SphericalMercator));
            // Metres read as degrees fall outside the world.
            Assert.Equal(OperationResult.OVERFLOW, RasterImageReader.checkProjection(GeoTiff(TestData.NewFolder(), "EPSG:3857", "1000 9000000 2280 8000000"), ProjectionOsr.WGS84LatLon));
            Assert.Equal(OperationResult.FORMATERROR, RasterImageReader.checkProjection(tif + ".missing", ProjectionOsr.SphericalMercator));
        }

        [Fact]
        public void ReaderTilesAUtmGeoTiffInMercator()
        {
            ProjectionOsr utm = ProjectionOsr.UTM(-3, 40);
            XY ul = utm.FromLatLon(new XY(-3, 40));
            string tif = GeoTiff(TestData.NewFolder(), "EPSG:32630", ul.X + " " + ul.Y + " " + (ul.X + 640) + " " + (ul.Y - 320));

            // Opened, reprojected to Mercator with an alpha band, then cut into a level 15 tile.
            var reader = new RasterImageReader();
            reader.prepareImage(tif);
            Assert.Equal("+proj=utm +zone=30 +datum=WGS84 +units=m +no_defs", reader.Projection.Proj4);
            XY corner = ProjectionOsr.WGS84LatLon.To(ProjectionOsr.SphericalMercator, new XY(-3, 40));
            Assert.Equal(corner.X, reader.XUpperLeftCorner, 0);
            Assert.Equal(corner.Y, reader.YUpperLeftCorner, 0);

            // For each quarter, the level 19 tile (Bing quadkey) that holds its centre lies
            // inside that quarter and comes out in its colour.
            const int level = 19;
            double world = 2 * Math.PI * 6378137, tileSize = world / (1 << level);
            for (int q = 0; q < 4; q++)
            {
                XY at = ProjectionOsr.SphericalMercator.FromLatLon(utm.ToLatLon(new XY(ul.X + 160 + q % 2 * 320, ul.Y - 80 - q / 2 * 160)));
                int tx = (int)((at.X + world / 2) / tileSize), ty = (int)((world / 2 - at.Y) / tileSize);
                string quadKey = "";
                for (int i = level - 1; i >= 0; i--)
                    quadKey += (((tx >> i) & 1) + 2 * ((ty >> i) & 1)).ToString();
                Bitmap tile = reader.getTileDirect(quadKey, 0);
                Assert.Equal(Quarters[q].ToArgb(), tile.GetPixel(0, 0).ToArgb());
                Assert.Equal(Quarters[q].ToArgb(), tile.GetPixel(255, 255).ToArgb());
            }
            reader.finalizeImage();
        }

        [Fact]
        public void ReaderDrawsTilesOnlyInsideTheImage()
        {
            // A GeoTIFF in longitudes and latitudes (reprojected, with an alpha band) and one in
            // Mercator (read as it is, RGB). The level 13 tile that holds the image's north-west
            // corner, which the image only partly covers, draws no pixel outside the image (one
            // pixel of margin), and some inside.
            foreach (string tif in new[] { GeoTiff(TestData.NewFolder(), "EPSG:4326", "10 50.1 10.1 50"), GeoTiff(TestData.NewFolder(), "EPSG:3857", "1000 2640 2280 2000") })
            {
                var reader = new RasterImageReader();
                reader.prepareImage(tif);
                const int level = 13;
                XY nw = ProjectionSphericalMercator.ToPixel(level, new XY(reader.XUpperLeftCorner, reader.YUpperLeftCorner));
                XY se = ProjectionSphericalMercator.ToPixel(level, new XY(reader.XUpperLeftCorner + reader.XRasterSize * reader.XResolution, reader.YUpperLeftCorner + reader.YRasterSize * reader.YResolution));
                int tx = (int)nw.X / 256, ty = (int)nw.Y / 256, stray = 0, drawn = 0;
                Bitmap tile = reader.getTileDirect(new TileID(tx, ty, level).MosaicQuadTreeKey, 0);
                for (int x = 0; x < 256; x++)
                    for (int y = 0; y < 256; y++)
                        if (tile.GetPixel(x, y).A != 0)
                        {
                            drawn++;
                            if (tx * 256 + x < nw.X - 1 || tx * 256 + x > se.X + 1 || ty * 256 + y < nw.Y - 1 || ty * 256 + y > se.Y + 1)
                                stray++;
                        }
                Assert.Equal(0, stray);
                Assert.NotEqual(0, drawn);
                reader.finalizeImage();
            }
        }

        [Fact]
        public void ReaderDrawsOneBandGrayAndPaletteTiles()
        {
            // The quarter image's red band scaled to grays (200 in the red quarter), as it is, with
            // the red band as alpha, and under a colour table that gives index i the colour
            // (i, 0, 255 - i). In the level 13 tile that holds the image, a pixel of the red
            // quarter has its gray or colour, and one west of the image stays transparent.
            string dir = TestData.NewFolder();
            const string ullr = "1000 2640 2280 2000";
            string gray = GeoTiff(dir, "EPSG:3857", ullr, "-b 1 -scale 0 255 50 200");
            string vrt = Path.Combine(dir, "palette.vrt"), palette = Path.Combine(dir, "palette.tif");
            File.WriteAllText(vrt, "<VRTDataset rasterXSize=\"64\" rasterYSize=\"32\"><VRTRasterBand dataType=\"Byte\" band=\"1\"><ColorInterp>Palette</ColorInterp><ColorTable>"
                + string.Concat(Enumerable.Range(0, 256).Select(i => "<Entry c1=\"" + i + "\" c2=\"0\" c3=\"" + (255 - i) + "\" c4=\"255\"/>"))
                + "</ColorTable><SimpleSource><SourceFilename>" + gray + "</SourceFilename><SourceBand>1</SourceBand></SimpleSource></VRTRasterBand></VRTDataset>");
            TestData.Gdal("gdal_translate", "-q -of GTiff -a_srs EPSG:3857 -a_ullr " + ullr + " " + vrt + " " + palette);
            string grayAlpha = GeoTiff(TestData.NewFolder(), "EPSG:3857", ullr, "-b 1 -b 1 -scale_1 0 255 50 200 -colorinterp gray,alpha");
            foreach (var file in new[] { Tuple.Create(gray, Color.FromArgb(200, 200, 200)), Tuple.Create(grayAlpha, Color.FromArgb(200, 200, 200)), Tuple.Create(palette, Color.FromArgb(200, 0, 55)) })
            {
                var reader = new RasterImageReader();
                reader.prepareImage(file.Item1);
                const int level = 13;
                XY nw = ProjectionSphericalMercator.ToPixel(level, new XY(reader.XUpperLeftCorner, reader.YUpperLeftCorner));
                int tx = (int)nw.X / 256, ty = (int)nw.Y / 256, x = (int)nw.X % 256, y = (int)nw.Y % 256;
                Bitmap tile = reader.getTileDirect(new TileID(tx, ty, level).MosaicQuadTreeKey, 0);
                Assert.Equal(file.Item2.ToArgb(), tile.GetPixel(x + 4, y + 4).ToArgb());
                Assert.Equal(0, tile.GetPixel(x - 4, y + 4).A);
                reader.finalizeImage();
            }
        }

        [Fact]
        public void WriterWritesAMercatorGeoTiffFromLongitudesAndLatitudes()
        {
            string dir = TestData.NewFolder();
            string tif = Path.Combine(dir, "export.tif");
            var bounds = new Bounds(-4, 40, -3, 40.5);

            new RasterImageWriter().exportImageOld(QuarterImage(40, 20), tif, ProjectionOsr.WGS84LatLon, ProjectionOsr.SphericalMercator,
                RasterImageWriter.RASTER_FORMAT.GTiff, bounds, false, true, 0);

            // Read back: north up, the corner at the bounds' north-west, the quarters in place.
            var reader = new RasterImageReader();
            reader.readImageProperties(tif);
            XY corner = ProjectionOsr.WGS84LatLon.To(ProjectionOsr.SphericalMercator, new XY(-4, 40.5));
            Assert.Equal(corner.X, reader.XUpperLeftCorner, 0);
            Assert.Equal(corner.Y, reader.YUpperLeftCorner, 0);
            Assert.True(reader.YResolution < 0);
            AssertQuarters(reader.readImage(tif, ProjectionOsr.SphericalMercator), 2);
            Assert.StartsWith("PROJCS[\"WGS 84 / Pseudo-Mercator\"", File.ReadAllText(Path.Combine(dir, "export.prj")));
        }
    }
}

/*
 * Tests map imagery end to end: a server account signed into a BDataLoader, ortho tiles fetched
 * and painted through MossaicImageryLayer, and pixel-to-world work on one oblique image through
 * DiscreteImageInfo. Two nested layer subclasses drive the painting: one draws on the calling
 * thread into a bitmap it returns, and one fails every tile and paints in the background so that
 * only the Map's Loading events show what happened. SignedIn supplies a loader that already holds
 * the account, and each test builds its own Map at ortho zoom 17.
 */
using System;
using System.Collections.Generic;
using System.IO;
using CALTALOR;
using Fentafen.Mivolor;
using Mivolor.Controls;
using Xunit;

namespace Mivolor.Tests
{
    /// <summary>
    /// The map's imagery on the imaging SDK's stand-in: a server account's data, its ortho tiles
    /// through the mosaic layer, and an oblique image through DiscreteImageInfo.
    /// </summary>
    public class ImageryTests
    {
        const string Account = "blomurbex3dserver:alice:secret@server=imagery.invalid@auth=/app/Login@base=/geo";
        /// <summary>
        /// Spherical mercator coordinates sent as the oblique image's requested position; the test
        /// then checks that the returned image's bounds contain them.
        /// </summary>
        const double CenterX = 260000, CenterY = 6250000;

        /// <summary>
        /// The mosaic layer painted on the calling thread, as a print does.
        /// </summary>
        class PaintedLayer : MossaicImageryLayer
        {
            /// <summary>
            /// Takes the same arguments as the plain layers built in the first test; only the
            /// loader differs.
            /// </summary>
            public PaintedLayer(Map map, BDataLoader loader)
                : base(map.MapContext, loader, true, OrientationType.Ortho, null, "base", ProjectionOsr.SphericalMercator.Name) { }

            public System.Drawing.Bitmap Paint(MapMode mapMode)
            {
                // The bitmap has the mode's pixel size and belongs to the caller, which disposes
                // it.
                System.Drawing.Bitmap bitmap = new System.Drawing.Bitmap(mapMode.Width, mapMode.Height);
                using (System.Drawing.Graphics graphics = System.Drawing.Graphics.FromImage(bitmap))
                    RepaintSynchro(graphics, -1, mapMode);
                return bitmap;
            }
        }

        /// <summary>
        /// A mosaic layer whose every tile fails, as a server that cannot be reached.
        /// </summary>
        class FailingLayer : MossaicImageryLayer
        {
            public FailingLayer(Map map)
                : base(map.MapContext, new BDataLoader(), true, OrientationType.Ortho, null, "base", ProjectionOsr.SphericalMercator.Name) { }

            /// <summary>
            /// Every tile throws, so the test shows whether the layer still reports that loading
            /// has ended when nothing succeeds.
            /// </summary>
            protected override System.Drawing.Bitmap LoadMosaicTile(OrientationType orientation, TileID tileID)
            {
                throw new InvalidOperationException("no tile");
            }

            /// <summary>
            /// The bitmap is thrown away at once, so the outcome can be seen only through the Map's
            /// Loading events.
            /// </summary>
            public void PaintInBackground(MapMode mapMode)
            {
                using (System.Drawing.Bitmap bitmap = new System.Drawing.Bitmap(mapMode.Width, mapMode.Height))
                using (System.Drawing.Graphics graphics = System.Drawing.Graphics.FromImage(bitmap))
                    Repaint(graphics, 0, mapMode);
            }
        }

        /// <summary>
        /// Asserting here makes a failed sign-in stop the calling test at once, before any layer is
        /// built.
        /// </summary>
        static BDataLoader SignedIn()
        {
            BDataLoader loader = new BDataLoader();
            Assert.Equal(BLerror.BL_SUCCESS, loader.AddDataSource(Account));
            return loader;
        }

        [Fact]
        public void ServerAccountIsListedAndItsOrthoTilesLoad()
        {
            BDataLoader loader = new BDataLoader();
            // Counts DataSourceUpdated; after both calls it must be 1, so the refused library
            // raised no event and the account raised exactly one.
            int updates = 0;
            loader.DataSourceUpdated += (s, e) => updates++;
            // A local library needs a licence, and none is ever accepted.
            Assert.NotEqual(BLerror.BL_SUCCESS, loader.AddDataSource("blomlib:" + Path.GetTempPath()));
            Assert.Equal(BLerror.BL_SUCCESS, loader.AddDataSource(Account));
            Assert.Equal(1, updates);
            List<string> sources;
            loader.GetDataSources(out sources);
            // The source comes back as the exact account string that was added.
            Assert.Equal(new[] { Account }, sources);

            Map map = new Map { Width = 256, Height = 256 };
            map.OrthoZoom = 17;
            map.DataLoader = loader;
            // The mode's description lists the data sources once its extent has been worked out.
            Assert.NotNull(map.MapMode.Extent);
            Assert.Contains("Datasource - " + Account, map.MapMode.ToString());

            MossaicImageryLayer layer = new MossaicImageryLayer(map.MapContext, loader, true, OrientationType.Ortho, null, "base", ProjectionOsr.SphericalMercator.Name);
            // One prefetch of the 256 by 256 view at zoom 17 fills exactly one cache entry.
            layer.PrefetchTiles(map.MapMode);
            Assert.Equal(1, layer.CurrentCacheSize);
            string copyright, minDate, maxDate;
            layer.GetCopyright(map.MapMode, out copyright, out minDate, out maxDate, 17, 2.33, 48.85);
            Assert.Contains("alice", copyright);

            // Without a signed-in account there is nothing to load.
            MossaicImageryLayer empty = new MossaicImageryLayer(map.MapContext, new BDataLoader(), true, OrientationType.Ortho, null, "base", ProjectionOsr.SphericalMercator.Name);
            empty.PrefetchTiles(map.MapMode);
            Assert.Equal(0, empty.CurrentCacheSize);
        }

        [Fact]
        public void FailedTileDownloadsEndTheLoading()
        {
            Map map = new Map { Width = 256, Height = 256 };
            map.OrthoZoom = 17;
            var loading = new List<bool>();
            map.Loading += (s, e) => { lock (loading) loading.Add(e.IsLoading); };
            new FailingLayer(map).PaintInBackground(map.MapMode);
            // Repaint works in the background, so this polls up to 50 times, 100 ms apart, which
            // is about five seconds at most.
            for (int i = 0; i < 50 && !Ended(loading); i++)
                System.Threading.Thread.Sleep(100);
            Assert.True(Ended(loading));
        }

        static bool Ended(List<bool> loading)
        {
            // The lock is needed because events may arrive on other threads. An empty list counts
            // as not ended, so a layer that never raises Loading fails the test.
            lock (loading) return loading.Count > 0 && !loading[loading.Count - 1];
        }

        [Fact]
        public void MosaicTilesCoverTheViewInEveryOrientation()
        {
            Map map = new Map { Width = 300, Height = 200 };
            map.OrthoZoom = 17;
            map.DataLoader = SignedIn();
            PaintedLayer layer = new PaintedLayer(map, map.DataLoader);
            // In each of the four orientations, the four corners and the centre of the 300 by 200
            // view must be fully opaque (alpha 255), showing that the tiles cover the turned view.
            foreach (OrientationType orientation in new[] { OrientationType.North, OrientationType.South, OrientationType.East, OrientationType.West })
            {
                map.Orientation = orientation;
                using (System.Drawing.Bitmap bitmap = layer.Paint(map.MapMode))
                    foreach (System.Drawing.Point corner in new[] { new System.Drawing.Point(0, 0), new System.Drawing.Point(299, 0), new System.Drawing.Point(0, 199), new System.Drawing.Point(299, 199), new System.Drawing.Point(150, 100) })
                        Assert.Equal(255, bitmap.GetPixel(corner.X, corner.Y).A);
            }
        }

        [Fact]
        public void ObliqueImageTransformsPixelsToWorldAndBackAndMeasuresHeights()
        {
            string mercator = ProjectionOsr.SphericalMercator.Name;
            BDiscreteImage image;
            Assert.Equal(BLerror.BL_SUCCESS, SignedIn().LoadDiscreteImage(out image, CenterX, CenterY, mercator, BLorientation.BLO_North, null));
            DiscreteImageInfo info = new DiscreteImageInfo(image);
            Assert.Equal(BLorientation.BLO_North, info.Orientation);
            Assert.True(info.Bounds.Left < CenterX && CenterX < info.Bounds.Right && info.Bounds.Bottom < CenterY && CenterY < info.Bounds.Top);
            // At level -2 each side is a quarter of full size. Full size is therefore 4096 by
            // 3072, which puts its centre at 2048, 1536 as used below.
            Assert.Equal(new System.Drawing.Size(1024, 768), info.GetCurrentSize(-2));

            XY world = info.TransformPointToWorld(new XY(1000, 800), mercator);
            Assert.True(info.Bounds.Left < world.X && world.X < info.Bounds.Right);
            var point = new Mivolor.Controls.Geometries.Point(world.X, world.Y);
            // With true the point gets full-resolution pixels (1000, 800); at level -2 the same
            // point gets 1000 / 4 = 250 and 800 / 4 = 200.
            Assert.True(info.TransformPointToDiscreteImage(point, mercator, true));
            Assert.Equal(1000, point.ObliqueX);
            Assert.Equal(800, point.ObliqueY);
            Assert.True(info.TransformPointToDiscreteImage(point, -2, mercator, false));
            Assert.Equal(250, point.ObliqueX);
            Assert.Equal(200, point.ObliqueY);
            // Going back from the level -2 pixel must land on the same world point to six decimal
            // places.
            XY zoomed = info.TransformPointToWorld(new XY(250, 200), -2, mercator);
            Assert.Equal(world.X, zoomed.X, 6);
            Assert.Equal(world.Y, zoomed.Y, 6);

            // At the image centre a vertical stands straight up; 100 pixels of it are about 21 m
            // for a camera 1000 m up looking down at 45 degrees with 0.15 m pixels.
            Assert.Equal(-Math.PI / 2, info.CalculateHeightMeasuringAngle(2048, 1536), 6);
            Assert.InRange(info.CalculateHeight(2048, 1536, 2048, 1436), 20.5, 22);
            // A measure from a pixel to itself is zero, and the centre pixel has no elevation.
            Assert.Equal(0, info.CalculateHeight(2048, 1536, 2048, 1536), 6);
            Assert.Equal(0, info.CalculateElevationInOblique(2048, 1536), 6);

            // A pixel outside the image has no world point.
            Assert.Null(info.TransformPointToWorld(new XY(-10, 800), mercator));
            // A row far above the image has no world point, just as a negative column does.
            Assert.Null(info.TransformPointToWorld(new XY(2048, -100000), mercator));
            // After Dispose, CalculateHeight gives NaN instead of throwing.
            info.Dispose();
            Assert.True(double.IsNaN(info.CalculateHeight(2048, 1536, 2048, 1436)));
        }
    }
}

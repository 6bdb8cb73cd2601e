/*
 * Shows a georeferenced raster file as a tiled map layer. The constructor opens the file through a
 * RasterImageReader and applies the source projection when one is given. It forwards the reader's
 * progress events with the layer as sender and computes the layer bounds from the reader's corner,
 * resolution and raster size. Mosaic tiles are then fetched from the same reader by quadtree key,
 * while discrete tiles are never supplied.
 */
using System.Drawing;

namespace Mivolor.Controls
{
    public class TiledRasterImageLayer : TileGridBasedLayer
    {
        /// <summary>
        /// Sizes the threadReader and threadReaderLock arrays.
        /// </summary>
        private const int NUM_CONCURRENT_THREADS = 5;
        private string _path;
        private ProjectionOsr _srcProjection;
        private RasterImageReader reader;

        private Bounds _bounds;

        public event TiledRasterImageLayerProgressEventHandler RasterImageReaderProgress;

        protected void OnTiledRasterImageLayerProgress(object sender, ReaderProgressEventArgs e)
        {
            if (RasterImageReaderProgress != null)
            {
                RasterImageReaderProgress(sender, e);
            }
        }

        private RasterImageReader[] threadReader = new RasterImageReader[NUM_CONCURRENT_THREADS];
        private bool[] threadReaderLock = new bool[NUM_CONCURRENT_THREADS];

        public TiledRasterImageLayer(MapContext mapContext, string path, ProjectionOsr srcProjection)
            : base(mapContext)
        {
            _path = path;
            _srcProjection = srcProjection;

            reader = new RasterImageReader();

            if (_srcProjection != null)
            {
                reader.Projection = _srcProjection;
            }
            reader.RasterImageReaderProgress += reader_RasterImageReaderProgress;
            reader.prepareImage(path);


             double xRes = reader.XResolution;
             double xRot = reader.XRotation;
             double yRot = reader.YRotation;
             double yRes = reader.YResolution;

             double top = reader.YUpperLeftCorner;
             double left = reader.XUpperLeftCorner;

             // Each far edge is the corner plus pixel count times pixel size; e.g. top 100, 50
             // rows and yRes -2 give bottom 0.
             double bottom = top + (reader.YRasterSize * yRes);
             double right = left + (reader.XRasterSize * xRes);

            // Bounds takes left, bottom, right and top, in this order.
            _bounds = new Bounds(left, bottom, right, top);
        }

        private void reader_RasterImageReaderProgress(object sender, ReaderProgressEventArgs e)
        {
            // Re-raises with the layer, not the reader, as sender.
            OnTiledRasterImageLayerProgress(this, e);
        }

        public override Bounds LayerBounds
        {
            get { return _bounds; }
        }

        protected override Color BaseColor
        {
            get { return Color.Transparent; }
        }

        public override bool IsEmpty
        {
            get { return false; }
        }

        protected override Bitmap LoadMosaicTile(OrientationType orientation, TileID tileID)
        {
            // Mosaic creation is done by the reader.
            return reader.getTileDirect(tileID.MosaicQuadTreeKey, 0);        
        }

        protected override Bitmap LoadDiscreteTile(DiscreteImageInfo discreteImageInfo, TileID tileID)
        {
            // No discrete tiles; this layer serves mosaic tiles only.
            return null;
        }

        public override object Clone()
        {
            // The clone opens the file again with its own reader instead of sharing this one.
            return new TiledRasterImageLayer(MapContext, _path, _srcProjection);
        }
    }
}

using System;
using System.Drawing;
using CALTALOR;

namespace Mivolor.Controls
{
    /// <summary>
    /// One oblique ("discrete") image of the imaging SDK as the map uses it. Oblique zooms run
    /// down from 0 (full resolution): zoom -n shows the image at 1/2^n of its size, and pixel
    /// points at a zoom are full resolution pixels divided by that ratio.
    /// </summary>
    public class DiscreteImageInfo : IDisposable
    {
        private readonly BDiscreteImage _image;
        private readonly Bounds _bounds;

        /// <summary>
        /// Wraps an image loaded by the SDK. The footprint corners (WGS84) give the bounds in
        /// spherical mercator, the projection the map works in.
        /// </summary>
        public DiscreteImageInfo(BDiscreteImage image)
        {
            _image = image;
            Bounds footprint = new Bounds(image.ULx, image.ULy, image.LRx, image.LRy);
            footprint.Expand(image.URx, image.URy);
            footprint.Expand(image.LLx, image.LLy);
            _bounds = footprint.WGS84BoundsToMsBounds();
        }

        public BDiscreteImage BDiscreteImage
        {
            get { return _image; }
        }

        /// <summary>
        /// The image footprint in spherical mercator.
        /// </summary>
        public Bounds Bounds
        {
            get { return _bounds; }
        }

        public string ObliqueID
        {
            get { return _image.ID; }
        }

        public BLorientation Orientation
        {
            get { return _image.Orientation; }
        }

        /// <summary>
        /// Size divisor of an oblique zoom: 1 at zoom 0 and above, 2^n at zoom -n.
        /// </summary>
        public static int GetObliqueZoomRatio(int zoom)
        {
            return 1 << Math.Max(0, -zoom);
        }

        /// <summary>
        /// The image size in pixels at the given oblique zoom, rounded up.
        /// </summary>
        public Size GetCurrentSize(int zoom)
        {
            int ratio = GetObliqueZoomRatio(zoom);
            return new Size((_image.ImageCols + ratio - 1) / ratio, (_image.ImageRows + ratio - 1) / ratio);
        }

        #region Transformations

        /// <summary>
        /// Fills ObliqueX and ObliqueY (full resolution pixels, rounded) of the point from its world
        /// coordinates in the given projection. Precise uses the terrain (3D) transformation.
        /// </summary>
        public bool TransformPointToDiscreteImage(Geometries.Point point, string projectionName, bool precise)
        {
            double[] points = new double[] { point.X, point.Y };
            if (TransformPointsToDiscreteImage(points, projectionName, precise) != (int)BLerror.BL_SUCCESS)
                return false;
            point.ObliqueX = Convert.ToInt32(points[0]);
            point.ObliqueY = Convert.ToInt32(points[1]);
            return true;
        }

        /// <summary>
        /// As above, with ObliqueX and ObliqueY in pixels of the given oblique zoom.
        /// </summary>
        public bool TransformPointToDiscreteImage(Geometries.Point point, int zoom, string projectionName, bool precise)
        {
            if (!TransformPointToDiscreteImage(point, projectionName, precise))
                return false;
            int ratio = GetObliqueZoomRatio(zoom);
            point.ObliqueX /= ratio;
            point.ObliqueY /= ratio;
            return true;
        }

        /// <summary>
        /// Transforms x, y pairs in place from world coordinates to full resolution pixels. Returns
        /// the SDK's result, 0 on success.
        /// </summary>
        public int TransformPointsToDiscreteImage(double[] points, string projectionName, bool precise)
        {
            return (int)_image.TransformPoints(points,
                precise ? BDiscreteImage.BLtransformationDirection.BL_TO_DISCRETE_IMAGE_3D : BDiscreteImage.BLtransformationDirection.BL_TO_DISCRETE_IMAGE,
                projectionName);
        }

        /// <summary>
        /// The world point of a full resolution pixel, or null when the image cannot place it.
        /// </summary>
        public XY TransformPointToWorld(XY pixelPoint, string projectionName)
        {
            double[] points = new double[] { pixelPoint.X, pixelPoint.Y };
            if (_image.TransformPoints(points, BDiscreteImage.BLtransformationDirection.BL_TO_WORLD, projectionName) != BLerror.BL_SUCCESS)
                return null;
            return new XY(points[0], points[1]);
        }

        /// <summary>
        /// The world point of a pixel of the given oblique zoom, or null.
        /// </summary>
        public XY TransformPointToWorld(XY pixelPoint, int zoom, string projectionName)
        {
            int ratio = GetObliqueZoomRatio(zoom);
            return TransformPointToWorld(new XY(pixelPoint.X * ratio, pixelPoint.Y * ratio), projectionName);
        }

        #endregion

        #region Measures

        /// <summary>
        /// Height in meters between a ground pixel and the pixel above it; NaN when the SDK cannot
        /// measure it.
        /// </summary>
        public double CalculateHeight(double x1, double y1, double x2, double y2)
        {
            double height;
            return _image.CalculateHeight(out height, x1, y1, x2, y2) == BLerror.BL_SUCCESS ? height : double.NaN;
        }

        public double CalculateHeightMeasuringAngle(double x, double y)
        {
            double angle;
            return _image.CalculateHeightMeasuringAngle(out angle, x, y) == BLerror.BL_SUCCESS ? angle : double.NaN;
        }

        public double CalculateElevationInOblique(double x, double y)
        {
            double elevation;
            return _image.CalculateElevation(out elevation, x, y) == BLerror.BL_SUCCESS ? elevation : double.NaN;
        }

        #endregion

        #region Imagery

        /// <summary>
        /// Tile (x, y) of the image at an oblique zoom, or null when the SDK has none.
        /// </summary>
        public Bitmap LoadImageTile(int zoom, int x, int y, string overlay)
        {
            Bitmap bitmap;
            if (_image.LoadImageTile(out bitmap, -Math.Min(0, zoom), x, y, overlay) != BLerror.BL_SUCCESS)
                return null;
            return bitmap;
        }

        public System.Windows.Media.Imaging.BitmapSource LoadImageTileAsBitmapSource(int zoom, int x, int y, string overlay)
        {
            System.Windows.Media.Imaging.BitmapSource bitmap;
            if (_image.LoadImageTile(out bitmap, -Math.Min(0, zoom), x, y, overlay) != BLerror.BL_SUCCESS)
                return null;
            return bitmap;
        }

        public BLerror GetDataInformation(BAttributesReceiver receiver)
        {
            return _image.GetDataInformation(receiver);
        }

        #endregion

        public void Dispose()
        {
            _image.Dispose();
        }
    }
}

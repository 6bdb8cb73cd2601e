using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using CALTALOR;
using OSGeo.OGR;
using ogr = OSGeo.OGR.Ogr;
using osr = OSGeo.OSR.Osr;
using DotSpatial.Data;
using OSGeo.OSR;


namespace Mivolor.Controls
{
    /// <summary>
    /// This describes the current view mode
    /// The one used to navigate on the map
    /// </summary>
    public class MapMode
    {
        /// <summary>
        /// Screen DPI without zoom
        /// </summary>
        public const int SCREEN_DPI = 96;

        /// <summary>
        /// Default printing scale factor
        /// </summary>
        public const float SCREEN_PRINTING_SCALE_FACTOR = 1f;

        /// <summary>
        /// Meters per pixel at zoom level 0 in spherical mercator
        /// </summary>
        private const double METERS_PER_PIXEL = 156543.0339;

        /// <summary>
        /// It is the initial zoom
        /// </summary>
        private readonly int _orthoZoom;

        /// <summary>
        /// Scale to apply when display a bitmap (rotation/scale)
        /// Attention it uses a transformation stack
        /// </summary>
        public readonly float Scale;

        /// <summary>
        /// All layers, attributes, images, ..., to display
        /// </summary>
        public readonly BDataLoader DataLoader;

        /// <summary>
        /// 4 possible rotations on discrete image (N, W, S, E)
        /// </summary>
        public readonly OrientationType Orientation;

        /// <summary>
        /// Properties of the discrete image (from CALTALOR class)
        /// </summary>
        public readonly DiscreteImageInfo DiscreteImageInfo;

        /// <summary>
        /// Indicate if a mosaic map is to be troned resulting in north view
        /// </summary>
        public readonly bool IsForcedToDisplayNorthSideUp;

        /// <summary>
        /// Current projection (geographic system for Mosaic and tiles images in Rectified view mode)
        /// </summary>
        public readonly ProjectionOsr Projection;

        /// <summary>
        /// Center of the view (used NOT to display nor print)
        /// </summary>
        public readonly XY PixelPoint;

        /// <summary>
        /// Targeted physical dpi of the view
        /// </summary>
        public readonly int DPI;

        /// <summary>
        /// The printing scale factor (DPI/SCREEN_DPI)
        /// </summary>
        public readonly float PrintingScaleFactor;


        /// <summary>
        /// Computed lazily by _UpdateExtents on the first read of Extent or ScaledExtent. Every
        /// input it depends on is readonly, so once set it never goes stale.
        /// </summary>
        private Bounds _extent = null;



        /// <summary>
        /// Actual panel width in pixels without scale factor
        /// </summary>
        public readonly int Width = 200;

        /// <summary>
        /// Actual panel height in pixels without scale factor
        /// </summary>
        public readonly int Height = 200;

        /// <summary>
        /// Corresponds to scale values
        /// </summary>
        private Bounds _scaledExtent = null;

        /// <summary>
        /// Tile grid for mosaic view (used to display tiles in the main window)
        /// </summary>
        private TileGrid _tileGrid = null;

        /// <summary>
        /// It is the current view type
        /// </summary>
        public ViewType View
        {
            get
            {
                // The view type depends only on whether discrete image info was given, and every
                // transform below branches on it.
                if (this.DiscreteImageInfo != null) return ViewType.Discrete;
                return ViewType.Mosaic;
            }
        }

        /// <summary>
        /// Bounding box of the panel without scale factor
        /// </summary>
        public Bounds Extent
        {
            get
            {
                if (_extent == null) this._UpdateExtents();
                return _extent;
            }
        }

        /// <summary>
        /// Provides a viewable string representation of the current state of the mapmode instance
        /// </summary>
        /// <returns>String</returns>
        public override string ToString()
        {
            System.Text.StringBuilder stirngRepresentation = new System.Text.StringBuilder();
            try
            {
                stirngRepresentation.AppendLine("SCREEN_DPI - " + SCREEN_DPI.ToString());

                if (DiscreteImageInfo != null)
                {
                    stirngRepresentation.AppendLine("DiscreteImageInfo.BDiscreteImage.ID - " + DiscreteImageInfo.BDiscreteImage.ID.ToString());
                }

                if (DataLoader != null)
                {
                    List<string> dataSources = new List<string>();
                    this.DataLoader.GetDataSources(out dataSources);
                    foreach (var dataSource in dataSources)
                    {
                        stirngRepresentation.AppendLine("Datasource - " + dataSource);
                    }
                }

                // Reads the field, not Extent, so printing does not trigger the lazy computation.
                // If Extent has not been read yet the field is null, this throws, and the catch
                // returns the exception text instead.
                stirngRepresentation.AppendLine("_extent - " + _extent.ToString());
            }
            catch (Exception ex)
            {
                return ex.ToString();
            }
            return stirngRepresentation.ToString();
        }

        /// <summary>
        /// Optimized panel width according to scale
        /// This value is used for retrieving things
        /// </summary>
        public Bounds ScaledExtent
        {
            get
            {
                // Tests _extent rather than _scaledExtent because the discrete view leaves
                // _scaledExtent null. It stays null there, so callers get null in the discrete
                // view.
                if (_extent == null) this._UpdateExtents();
                return _scaledExtent;
            }
        }

        /// <summary>
        /// The tile grid given the current map mode
        /// </summary>
        public TileGrid TileGrid
        {
            get
            {
                if (_tileGrid == null)
                {
                    if (this.View == ViewType.Mosaic)
                    {
                        // The whole mosaic map is a square of 2^zoom tiles of 256 pixels, e.g.
                        // zoom 3 gives 2048 × 2048. The int product fits up to zoom 22. Forced
                        // north-up hands the grid Ortho instead of the view orientation.
                        this._tileGrid = new TileGrid(
                            (this.IsForcedToDisplayNorthSideUp ? OrientationType.Ortho : this.Orientation),
                            this._orthoZoom, this.PixelPoint,
                            new Size(
                                (int)Math.Pow(2, this._orthoZoom) * 256,
                                (int)Math.Pow(2, this._orthoZoom) * 256
                            ),
                            this.Scale,
                            new Size(this.Width, this.Height),
                            this.PrintingScaleFactor
                        );
                    }
                    else
                    {
                        // The discrete grid is always Ortho and sized to the image at the current
                        // oblique zoom.
                        this._tileGrid = new TileGrid(
                            OrientationType.Ortho, this.ObliqueZoom,
                            this.PixelPoint, this.DiscreteImageInfo.GetCurrentSize(this.ObliqueZoom),
                            this.Scale, new Size(this.Width, this.Height),
                            this.PrintingScaleFactor
                        );
                    }
                }
                return this._tileGrid;
            }
        }

        /// <summary>
        /// Mode map constructor
        /// </summary>
        /// <param name="dataLoader">Big data loader</param>
        /// <param name="discreteImageInfo">Discrete image info</param>
        /// <param name="projection">The targeted projection</param>
        /// <param name="orthoZoom">Zoom value priori to orthorectified view</param>
        /// <param name="pixelPoint">Pixel point located at view center</param>
        /// <param name="orientation">Orientation of the view</param>
        /// <param name="isForcedToDisplayNorthUp">Indicate that the png image has to be tronsed</param>
        /// <param name="width">View width (given windows form)</param>
        /// <param name="height">View height (given windows form)</param>
        /// <param name="scale">Scale applied on the bitmap view</param>
        /// <param name="dpi">Targeted dpi</param>
        public MapMode
        (
            BDataLoader dataLoader, DiscreteImageInfo discreteImageInfo, ProjectionOsr projection, int orthoZoom, XY pixelPoint, OrientationType orientation, bool isForcedToDisplayNorthUp,
            int width, int height, float scale, int dpi
        )
        {
            this._orthoZoom = orthoZoom;
            this.Scale = scale;
            this.Width = width;
            this.Height = height;
            this.DataLoader = dataLoader;
            this.Projection = projection;
            this.PixelPoint = pixelPoint;
            this.Orientation = orientation;
            this.DiscreteImageInfo = discreteImageInfo;
            this.IsForcedToDisplayNorthSideUp = isForcedToDisplayNorthUp;

            if (discreteImageInfo != null)
            {
                // A mismatch between the image's orientation and the given one is only logged.
                // Construction goes on with the given orientation.
                if (QUAVENIAContentProvider.FromQUAVENIAOrientation(discreteImageInfo.Orientation) != orientation)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Incompatible orientation in MapMode constructor parameters");
                }
            }

            DPI = dpi;
            // E.g. 300 dpi gives 3.125, and 96 dpi gives exactly 1. The float division keeps 150
            // dpi at 1.5 rather than 1.
            PrintingScaleFactor = (float)dpi / MapMode.SCREEN_DPI;
        }

        /// <summary>
        /// Mode map constructor (used with global and mosaic views)
        /// </summary>
        /// <param name="dataLoader">Big data loader</param>
        /// <param name="orthoZoom">Zoom value priori to orthorectified view</param>
        /// <param name="pixelPoint">Pixel point located at view center</param>
        /// <param name="orientation">Orientation of the view</param>
        /// <param name="isForcedToDisplayNorthUp">Indicate that the png image has to be tronsed</param>
        /// <param name="width">View width (given windows form)</param>
        /// <param name="height">View height (given windows form)</param>
        /// <param name="scale">Scale applied on the bitmap view</param>
        /// <param name="dpi">Targeted dpi</param>
        public MapMode(BDataLoader dataLoader, int orthoZoom, XY pixelPoint, OrientationType orientation, bool isForcedToDisplayNorthUp, int width, int height, float scale, int dpi)
        {
            this._orthoZoom = orthoZoom;
            this.Scale = scale;
            this.Width = width;
            this.Height = height;
            this.DataLoader = dataLoader;
            // This constructor always yields a mosaic view in spherical mercator.
            this.Projection = ProjectionOsr.SphericalMercator;
            this.PixelPoint = pixelPoint;
            this.Orientation = orientation;
            this.DiscreteImageInfo = null;
            this.IsForcedToDisplayNorthSideUp = isForcedToDisplayNorthUp;
            DPI = dpi;
            PrintingScaleFactor = (float)dpi / MapMode.SCREEN_DPI;
        }

        /// <summary>
        /// Mode map constructor (used to display the whole discrete image)
        /// </summary>
        /// <param name="discreteImageInfo">Discrete image info</param>
        /// <param name="obliqueZoom">The wanted oblique zoom</param>
        /// <param name="scale">Scale applied on the bitmap view</param>
        /// <param name="dpi">Targeted dpi</param>
        public MapMode(DiscreteImageInfo discreteImageInfo, int obliqueZoom, float scale, int dpi)
        {
            // The oblique zoom is stored offset by 15 in _orthoZoom, and ObliqueZoom subtracts it
            // back; e.g. oblique zoom 2 is stored as 17. Both discrete constructors must use the
            // same offset.
            this._orthoZoom = 15 + obliqueZoom;
            this.Scale = scale;

            Size size = discreteImageInfo.GetCurrentSize(obliqueZoom);
            // The view is sized to the whole image times Scale and centred on it, so the entire
            // image is visible. The centre division truncates odd sizes.
            this.Width = (int)(size.Width * this.Scale);
            this.Height = (int)(size.Height * this.Scale);
            this.DataLoader = null;
            this.Projection = ProjectionOsr.SphericalMercator;
            this.PixelPoint = new XY(size.Width / 2, size.Height / 2);
            this.Orientation = QUAVENIAContentProvider.FromQUAVENIAOrientation(discreteImageInfo.Orientation);
            this.DiscreteImageInfo = discreteImageInfo;
            this.IsForcedToDisplayNorthSideUp = false;
            DPI = dpi;
            PrintingScaleFactor = (float)dpi / MapMode.SCREEN_DPI;
        }

        /// <summary>
        /// Mode map constructor (used for zoom button)
        /// </summary>
        /// <param name="discreteImageInfo">Discrete image info</param>
        /// <param name="obliqueZoom">The wanted oblique zoom</param>
        /// <param name="scale">Scale applied on the bitmap view</param>
        /// <param name="pixelPoint">Pixel point located at view center</param>
        /// <param name="width">View width (given windows form)</param>
        /// <param name="height">View height (given windows form)</param>
        /// <param name="dpi">Targeted dpi</param>
        public MapMode(
            DiscreteImageInfo discreteImageInfo, int obliqueZoom, float scale, XY pixelPoint,
            int width, int height, int dpi
        )
        {
            this._orthoZoom = 15 + obliqueZoom;
            this.Scale = scale;

            Size size = discreteImageInfo.GetCurrentSize(obliqueZoom);
            this.Width = width;
            this.Height = height;
            this.DataLoader = null;
            this.Projection = ProjectionOsr.SphericalMercator;
            this.PixelPoint = pixelPoint;
            this.Orientation = QUAVENIAContentProvider.FromQUAVENIAOrientation(discreteImageInfo.Orientation);
            this.DiscreteImageInfo = discreteImageInfo;
            this.IsForcedToDisplayNorthSideUp = false;
            DPI = dpi;
            PrintingScaleFactor = (float)dpi / MapMode.SCREEN_DPI;
        }

        private void _UpdateExtents()
        {
            if (this.View == ViewType.Mosaic)
            {
                // Meters per pixel halves with each zoom level. At zoom 10 it is 156543.0339 /
                // 1024 ≈ 152.87, so a 200-pixel view spans about 30575 m.
                double worldScale = METERS_PER_PIXEL * Math.Pow(2d, -this._orthoZoom);
                double worldWidth = this.Width * worldScale;
                double worldHeight = this.Height * worldScale;

                if (!this.IsForcedToDisplayNorthSideUp)
                {
                    // East and West views show the map turned a quarter, so screen width covers
                    // world height and the extent swaps its sides. Forced north-up keeps them
                    // unswapped.
                    if (this.Orientation == OrientationType.West || this.Orientation == OrientationType.East)
                    {
                        worldWidth = this.Height * worldScale;
                        worldHeight = this.Width * worldScale;
                    }
                }

                XY centerPoint = this.TransformFromPixelPointToWorld(PixelPoint);

                this._extent = new Bounds(
                    centerPoint.X - worldWidth / 2, centerPoint.Y - worldHeight / 2,
                    centerPoint.X + worldWidth / 2, centerPoint.Y + worldHeight / 2
                );
                // The world area actually visible after the bitmap is scaled. Scale 2 halves both
                // sides around the same centre.
                this._scaledExtent = new Bounds(
                    centerPoint.X - worldWidth / this.Scale / 2, centerPoint.Y - worldHeight / this.Scale / 2,
                    centerPoint.X + worldWidth / this.Scale / 2, centerPoint.Y + worldHeight / this.Scale / 2
                );
            }
            else
            {
                int zoomRatio = this.ObliqueZoomRatio;
                // The discrete extent is in full-resolution image pixels: view pixels around
                // PixelPoint multiplied by the zoom ratio. Width / 2 is integer division, so an
                // odd width loses one pixel.
                this._extent = new Bounds(
                    (this.PixelPoint.X - this.Width / 2) * zoomRatio,
                    (this.PixelPoint.Y - this.Height / 2) * zoomRatio,
                    (this.PixelPoint.X + this.Width / 2) * zoomRatio,
                    (this.PixelPoint.Y + this.Height / 2) * zoomRatio
                );
                this._scaledExtent = null;
            }
        }

        /// <summary>
        /// Returns true when every given value equals this state, meaning this instance still
        /// describes the view. Scale and references are compared with ==, and the centre within
        /// 0.001 pixel. DPI is not compared.
        /// </summary>
        public bool IsUpdated(int orthoZoom, double scale, int width, int height, BDataLoader dataLoader, ProjectionOsr projection, XY pixelPoint, ViewType view, OrientationType orientation, DiscreteImageInfo discreteImageInfo, bool isForcedToDisplayNorthUp)
        {
            return
                _orthoZoom == orthoZoom
                && Scale == scale
                && Width == width
                && Height == height
                && DataLoader == dataLoader
                && Projection == projection
                && Math.Abs(PixelPoint.X - pixelPoint.X) < 0.001
                && Math.Abs(PixelPoint.Y - pixelPoint.Y) < 0.001
                && View == view
                && this.Orientation == orientation
                && this.DiscreteImageInfo == discreteImageInfo
                && IsForcedToDisplayNorthSideUp == isForcedToDisplayNorthUp;
        }

        public bool IsUpdated(MapMode mapMode)
        {
            // The same instance short-cuts. A null argument falls through and throws
            // NullReferenceException on the first field access.
            if (this == mapMode)
                return true;

            return
                _orthoZoom == mapMode._orthoZoom
                && Scale == mapMode.Scale
                && Width == mapMode.Width
                && Height == mapMode.Height
                && DataLoader == mapMode.DataLoader
                && Projection == mapMode.Projection
                && Math.Abs(PixelPoint.X - mapMode.PixelPoint.X) < 0.001
                && Math.Abs(PixelPoint.Y - mapMode.PixelPoint.Y) < 0.001
                && View == mapMode.View
                && Orientation == mapMode.Orientation
                && DiscreteImageInfo == mapMode.DiscreteImageInfo
                && IsForcedToDisplayNorthSideUp == mapMode.IsForcedToDisplayNorthSideUp;
        }

        /// <summary>
        /// It is actual zoom in view mode
        /// </summary>
        public int Zoom
        {
            get
            {
                // In the discrete view Zoom is the oblique zoom, not the stored value.
                if (this.View == ViewType.Discrete) return this.ObliqueZoom;
                return this._orthoZoom;
            }
        }

        public int OrthoZoom
        {
            get
            {
                return this._orthoZoom;
            }
        }

        /// <summary>
        /// Oblique zoom
        /// Only used on discrete mode
        /// </summary>
        public int ObliqueZoom
        {
            get
            {
                // Meaningful only in the discrete view. In the mosaic view it is the ortho zoom
                // minus 15 and can be negative.
                return (this._orthoZoom - 15);
            }
        }

        public int ObliqueZoomRatio
        {
            get
            {
                return Mivolor.Controls.DiscreteImageInfo.GetObliqueZoomRatio(this.ObliqueZoom);
            }
        }

        /// <summary>
        /// Creates a bitmap sized for the view at the targeted dpi
        /// </summary>
        /// <returns>WriteableBitmap instance</returns>
        internal System.Drawing.Bitmap CreateBitmap()
        {
            // Pixel size grows with DPI. Multiplying before dividing keeps integer precision, e.g.
            // a 200-pixel side at 300 dpi becomes 625 pixels.
            System.Drawing.Bitmap bitmap = new System.Drawing.Bitmap(
                 (this.DPI * this.Width) / MapMode.SCREEN_DPI,
                 (this.DPI * this.Height) / MapMode.SCREEN_DPI,
                 System.Drawing.Imaging.PixelFormat.Format32bppPArgb);
            bitmap.SetResolution(this.DPI, this.DPI);
            return (bitmap);
        }

        internal System.Drawing.Rectangle ApplyPrintingScaleFactor(System.Drawing.Rectangle rect)
        {
            // At screen DPI the input is returned untouched, so no float rounding happens.
            if (this.DPI == MapMode.SCREEN_DPI) return rect;
            return new System.Drawing.Rectangle(
                (int)(this.PrintingScaleFactor*rect.X),
                (int)(this.PrintingScaleFactor * rect.Y),
                (int)(this.PrintingScaleFactor * rect.Width),
                (int)(this.PrintingScaleFactor * rect.Height));
        }

        internal System.Windows.Rect ApplyPrintingScaleFactor(System.Windows.Rect rect)
        {
            if (this.DPI == MapMode.SCREEN_DPI) return rect;
            return new System.Windows.Rect(
                this.PrintingScaleFactor * rect.X,
                this.PrintingScaleFactor * rect.Y,
                this.PrintingScaleFactor * rect.Width,
                this.PrintingScaleFactor * rect.Height);
        }

        internal RectangleF ApplyPrintingScaleFactor(System.Drawing.RectangleF rect)
        {
            if (this.DPI == MapMode.SCREEN_DPI) return rect;
            // Built as an integer Rectangle and then converted, so the result is truncated to
            // whole numbers like the Rectangle overload.
            return new Rectangle(
                (int)(this.PrintingScaleFactor * rect.X),
                (int)(this.PrintingScaleFactor * rect.Y),
                (int)(this.PrintingScaleFactor * rect.Width),
                (int)(this.PrintingScaleFactor * rect.Height));
        }

        internal int ApplyPrintingScaleFactor(int value)
        {
            if (this.DPI == MapMode.SCREEN_DPI) return value;
            // The cast truncates toward zero, e.g. 3.125 × 5 = 15.625 gives 15.
            return (int)(this.PrintingScaleFactor * value);
        }

        internal double ApplyPrintingScaleFactor(double value)
        {
            if (this.DPI == MapMode.SCREEN_DPI) return value;
            return (double)(this.PrintingScaleFactor * value);
        }

        internal SizeF UnapplyPrintingScaleFactor(System.Drawing.SizeF size)
        {
            if (this.DPI == MapMode.SCREEN_DPI) return size;
            // Inverse of the scale factor, turning printed sizes back into screen units.
            return new SizeF(size.Width / this.PrintingScaleFactor, size.Height / this.PrintingScaleFactor);
        }

        /// <summary>
        /// Transform a mosaic point to scene according to the view orientation.
        /// </summary>
        public Point TransformFromMosaicPixelPointToScene(double pixelPointX, double pixelPointY)
        {
            // Inputs are in the world units of Extent, so this only makes sense in the mosaic
            // view. Output is in unscaled view pixels with Y flipped, because world Y grows
            // upward: the extent's top-left corner maps to (0, 0).
            double worldScale = METERS_PER_PIXEL * Math.Pow(2d, -this.OrthoZoom);
            double x = (pixelPointX - this.Extent.Left) / worldScale;
            double y = (this.Extent.Top - pixelPointY) / worldScale;

            double outX = 0;
            double outY = 0;

            if (IsForcedToDisplayNorthSideUp)
            {
                outX = x;
                outY = y;
            }
            else
            {
                switch (Orientation)
                {
                    case OrientationType.Ortho:
                    case OrientationType.North:
                        outX = x;
                        outY = y;
                        break;
                    // For East and West the extent was built with swapped sides, so x runs
                    // 0..Height and y runs 0..Width before the quarter turn. These cases must stay
                    // the inverse of those in TransformFromSceneToPixelPoint.
                    case OrientationType.East:
                        outX = y;
                        outY = Height - x;
                        break;
                    case OrientationType.West:
                        outX = Width - y;
                        outY = x;
                        break;
                    case OrientationType.South:
                        outX = Width - x;
                        outY = Height - y;
                        break;
                }
            }

            // Truncated to whole pixels, unlike the PointF variant.
            return new Point((int)outX, (int)outY);
        }


        /// <summary>
        /// Transform from pixel point to scene
        /// </summary>
        internal PointF TransformFromPixelPointToScene(Mivolor.Controls.Geometries.Point point)
        {
            if (this.View == ViewType.Discrete)
            {
                // Full-resolution image pixels are divided by the zoom ratio and shifted so that
                // PixelPoint lands at the view centre. E.g. ratio 4, ObliqueX 800, PixelPoint.X
                // 150 and Width 200 give 100 + 200 − 150 = 150.
                double outx = (this.Width / 2) + (point.ObliqueX / this.ObliqueZoomRatio) - this.PixelPoint.X;
                double outy = (this.Height / 2) + (point.ObliqueY / this.ObliqueZoomRatio) - this.PixelPoint.Y;
                return new PointF((float)outx, (float)outy);
            }
            else if (this.View == ViewType.Mosaic)
            {
                double worldScale = METERS_PER_PIXEL * Math.Pow(2d, -this.OrthoZoom);
                // Same mosaic math as TransformFromMosaicPixelPointToScene, kept in float without
                // truncation.
                double x = (point.X - this.Extent.Left) / worldScale;
                double y = (this.Extent.Top - point.Y) / worldScale;

                double outX = 0;
                double outY = 0;

                if (IsForcedToDisplayNorthSideUp)
                {
                    outX = x;
                    outY = y;
                }
                else
                {
                    switch (Orientation)
                    {
                        case OrientationType.Ortho:
                        case OrientationType.North:
                            outX = x;
                            outY = y;
                            break;
                        case OrientationType.East:
                            outX = y;
                            outY = Height - x;
                            break;
                        case OrientationType.West:
                            outX = Width - y;
                            outY = x;
                            break;
                        case OrientationType.South:
                            outX = Width - x;
                            outY = Height - y;
                            break;
                    }
                }

                return new PointF((float)outX, (float)outY);
            }
            // Any other view type yields (0, 0).
            return new PointF();
        }

        /// <summary>
        /// It is the view scale applied on the provided point
        /// This method is used to compute the direction on geo location
        /// and also when there is a need to determine location display
        /// </summary>
        internal XY TransformFromPixelPointToScreen(Mivolor.Controls.Geometries.Point point)
        {
            PointF transformedPoint = this.TransformFromPixelPointToScene(point);

            // Width / 2 is integer division before widening, so a width of 201 gives a centre of
            // 100.
            double centerX = this.Width / 2;
            double centerY = this.Height / 2;
            // Scaling happens about the view centre, matching the transform stack of
            // TransformGraphicsFromSceneToScreen. E.g. Width 200, Scale 2 and scene x 150 give 100
            // + 50 × 2 = 200. TransformFromScreenToScene undoes this.
            double destX = centerX + (transformedPoint.X - centerX) * this.Scale;
            double destY = centerY + (transformedPoint.Y - centerY) * this.Scale;

            return new XY(destX, destY);
        }

        // optimized version of method TransformFromPixelPointToScreen
        internal void TransformFromPixelPointToScreen(double inx, double iny, out double outx, out double outy)
        {
            // Same arithmetic as TransformFromPixelPointToScene followed by the centre scaling,
            // done on raw doubles. inx and iny are ObliqueX/ObliqueY in the discrete view and
            // world X/Y in the mosaic view. Any other view leaves both at 0 before scaling.
            double outxx = 0;
            double outyy = 0;

            if (this.View == ViewType.Discrete)
            {
                outxx =
                    (this.Width / 2)
                    + (inx / this.ObliqueZoomRatio)
                    - this.PixelPoint.X;

                outyy =
                    (this.Height / 2)
                    + (iny / this.ObliqueZoomRatio)
                    - this.PixelPoint.Y;

            }
            else if (this.View == ViewType.Mosaic)
            {
                double worldScale = METERS_PER_PIXEL * Math.Pow(2d, -this.OrthoZoom);
                double x = (inx - this.Extent.Left) / worldScale;
                double y = (this.Extent.Top - iny) / worldScale;

                if (IsForcedToDisplayNorthSideUp)
                {
                    outxx = x;
                    outyy = y;
                }
                else
                {
                    switch (Orientation)
                    {
                        case OrientationType.Ortho:
                        case OrientationType.North:
                            outxx = x;
                            outyy = y;
                            break;
                        case OrientationType.East:
                            outxx = y;
                            outyy = Height - x;
                            break;
                        case OrientationType.West:
                            outxx = Width - y;
                            outyy = x;
                            break;
                        case OrientationType.South:
                            outxx = Width - x;
                            outyy = Height - y;
                            break;
                    }
                }
            }

            double centerX = this.Width / 2;
            double centerY = this.Height / 2;

            outx = (double)(centerX + (outxx - centerX) * this.Scale);
            outy = (double)(centerY + (outyy - centerY) * this.Scale);
        }

        // optimized version of method TransformFromPixelPointToScreen
        internal PointF TransformFromPixelPointToScreenAsPointF(Mivolor.Controls.Geometries.Point point)
        {
            PointF transformedPoint = this.TransformFromPixelPointToScene(point);

            float centerX = this.Width / 2;
            float centerY = this.Height / 2;
            float destX = (float)(centerX + (transformedPoint.X - centerX) * this.Scale);
            float destY = (float)(centerY + (transformedPoint.Y - centerY) * this.Scale);

            return new PointF(destX, destY);
        }

        /// <summary>
        /// It is important to know that this function is completely dependent
        /// on the map mode and can lead to wrong results if not used with
        /// the exact mapmode state it has been calculated
        /// Returns actual graphic scale of the map
        /// </summary>
        internal float TransformGraphicsFromSceneToScreen(Graphics graphics)
        {
            // Center
            float sx = this.Width / 2;
            float sy = this.Height / 2;
            // Every call prepends, so points go through these steps in reverse call order: the
            // last transform added acts first. The whole matrix must give the same result as
            // TransformFromPixelPointToScreen for points from
            // TransformFromPixelPointToGraphicsScene.
            graphics.TranslateTransform(sx, sy);
            graphics.ScaleTransform((float)this.Scale, (float)this.Scale, MatrixOrder.Prepend);
            if (this.View == ViewType.Discrete)
            {
                float unitScale = (float)1 / this.ObliqueZoomRatio;
                // Discrete view: divide by the zoom ratio, subtract PixelPoint, scale, then
                // recentre. PixelPoint is truncated to whole pixels here, while the point
                // transforms keep its fraction.
                graphics.TranslateTransform(-(int)this.PixelPoint.X, -(int)this.PixelPoint.Y);
                graphics.ScaleTransform(unitScale, unitScale, MatrixOrder.Prepend);
                // The returned value is screen pixels per drawing unit, e.g. Scale 2 with ratio 4
                // gives 0.5.
                return (float)(this.Scale * unitScale);
            }
            else
            {
                // Undoes the centring so that the later steps work in view pixels from the
                // top-left corner.
                graphics.TranslateTransform(-sx, -sy);
                float worldScale = (float)(METERS_PER_PIXEL * Math.Pow(2d, -this.OrthoZoom));
                float unitScale = (float)1 / worldScale;
                if (this.IsForcedToDisplayNorthSideUp)
                {
                    graphics.ScaleTransform(unitScale, unitScale, MatrixOrder.Prepend);
                    graphics.TranslateTransform(-(float)this.Extent.Left, (float)this.Extent.Top);
                    // Applied first: flip Y, shift by the extent's left and top, then divide by
                    // meters per pixel. This gives the same (x, y) as the point transforms.
                    graphics.ScaleTransform(1, -1, MatrixOrder.Prepend);
                }
                else
                {
                    switch (this.Orientation)
                    {
                        case OrientationType.Ortho:
                        case OrientationType.North:
                            graphics.ScaleTransform(unitScale, unitScale, MatrixOrder.Prepend);
                            graphics.TranslateTransform(-(float)this.Extent.Left, (float)this.Extent.Top);
                            graphics.ScaleTransform(1, -1, MatrixOrder.Prepend);
                            break;
                        // Drawing input here has X and Y swapped by
                        // TransformFromPixelPointToGraphicsScene. With that swap, the steps give
                        // (Top − Y) / worldScale and Height − (X − Left) / worldScale, which is
                        // the East case of the point transforms.
                        case OrientationType.East:
                            graphics.TranslateTransform(0, (float)this.Height);
                            graphics.ScaleTransform(unitScale, unitScale, MatrixOrder.Prepend);
                            graphics.TranslateTransform((float)this.Extent.Top, (float)this.Extent.Left);
                            graphics.ScaleTransform(-1, -1, MatrixOrder.Prepend);
                            break;
                        case OrientationType.West:
                            // With the swapped input this gives Width − (Top − Y) / worldScale and
                            // (X − Left) / worldScale, matching the West case.
                            graphics.TranslateTransform((float)this.Width, 0);
                            graphics.ScaleTransform(unitScale, unitScale, MatrixOrder.Prepend);
                            graphics.TranslateTransform(-(float)this.Extent.Top, -(float)this.Extent.Left);
                            break;
                        case OrientationType.South:
                            // Gives Width − (X − Left) / worldScale and Height − (Top − Y) /
                            // worldScale, matching the South case.
                            graphics.TranslateTransform((float)this.Width, (float)this.Height);
                            graphics.ScaleTransform(unitScale, unitScale, MatrixOrder.Prepend);
                            graphics.TranslateTransform((float)this.Extent.Left, -(float)this.Extent.Top);
                            graphics.ScaleTransform(-1, 1, MatrixOrder.Prepend);
                            break;
                    }
                }
                // E.g. zoom 10 with Scale 1 gives about 1 / 152.87 ≈ 0.00654 screen pixels per
                // meter.
                return (float)(this.Scale * unitScale);
            }
        }

        internal PointF TransformFromPixelPointToGraphicsScene(Mivolor.Controls.Geometries.Point point)
        {
            // Produces the coordinates expected by the matrix of
            // TransformGraphicsFromSceneToScreen: full-resolution image pixels in the discrete
            // view and world coordinates in the mosaic view.
            if (this.View == ViewType.Discrete)
            {
                return new PointF((float)point.ObliqueX, (float)point.ObliqueY);
            }
            else if (this.View == ViewType.Mosaic)
            {
                if (!this.IsForcedToDisplayNorthSideUp)
                {
                    // East and West need X and Y swapped to match the matrix built for those
                    // orientations.
                    if (this.Orientation == OrientationType.East || this.Orientation == OrientationType.West)
                    {
                        return new PointF((float)point.Y, (float)point.X);
                    }
                }
                return new PointF((float)point.X, (float)point.Y);
            }
            else
            {
                return new PointF();
            }
        }

        internal PointF[] TransformFromPixelPointToGraphicsScene(List<Mivolor.Controls.Geometries.Point> points)
        {
            PointF[] ret = new PointF[points.Count];
            for (int i = 0; i < points.Count; ++i)
            {
                ret[i] = this.TransformFromPixelPointToGraphicsScene(points[i]);
            }
            return ret;
        }

        internal PointF[] TransformFromPixelPointToScreen(List<Mivolor.Controls.Geometries.Point> points)
        {
            PointF[] ret = new PointF[points.Count];
            for (int i = 0; i < points.Count; ++i)
            {
                ret[i] = this.TransformFromPixelPointToScreenAsPointF(points[i]);
            }
            return ret;
        }

        internal Mivolor.Controls.Geometries.Point TransformFromSceneToPixelPoint(XY point)
        {
            if (this.View == ViewType.Discrete)
            {
                // Inverse of the discrete scene transform. Convert.ToInt32 rounds halves to the
                // nearest even number.
                double x = (point.X + this.PixelPoint.X - (this.Width / 2)) * this.ObliqueZoomRatio;
                double y = (point.Y + this.PixelPoint.Y - (this.Height / 2)) * this.ObliqueZoomRatio;
                return new Mivolor.Controls.Geometries.Point(0, 0, Convert.ToInt32(x), Convert.ToInt32(y));
            }
            if (this.View == ViewType.Mosaic)
            {
                double x = 0;
                double y = 0;

                if (IsForcedToDisplayNorthSideUp)
                {
                    // Scene offsets from the view centre are added to PixelPoint to get map pixel
                    // coordinates, which are then converted to world.
                    x = point.X + this.PixelPoint.X - this.Width / 2;
                    y = point.Y + this.PixelPoint.Y - this.Height / 2;
                }
                else
                {
                    switch (Orientation)
                    {
                        case OrientationType.Ortho:
                        case OrientationType.North:
                            x = point.X + this.PixelPoint.X - this.Width / 2;
                            y = point.Y + this.PixelPoint.Y - this.Height / 2;
                            break;
                        // Undoes the quarter turn of TransformFromPixelPointToScene. Height and
                        // Width swap roles for East and West.
                        case OrientationType.East:
                            x = this.Height - point.Y + this.PixelPoint.X - this.Height / 2;
                            y = point.X + this.PixelPoint.Y - this.Width / 2;
                            break;
                        case OrientationType.West:
                            x = point.Y + this.PixelPoint.X - this.Height / 2;
                            y = this.Width - point.X + this.PixelPoint.Y - this.Width / 2;
                            break;
                        case OrientationType.South:
                            x = this.Width - point.X + this.PixelPoint.X - this.Width / 2;
                            y = this.Height - point.Y + this.PixelPoint.Y - this.Height / 2;
                            break;
                    }
                }

                XY worldPoint = TransformFromPixelPointToWorld(new XY(x, y));

                return new Mivolor.Controls.Geometries.Point(worldPoint.X, worldPoint.Y);
            }
            return new Mivolor.Controls.Geometries.Point();
        }

        /// <summary>
        /// Returns XY Coords in the graphic context (ellipse and images)
        /// It is useful in order to display things but you can not get geographic points
        /// This should not be used unless you have no other choice, but treat it as a temporary variable
        /// </summary>
        internal XY TransformFromScreenToScene(System.Drawing.Point point)
        {
            double middleX = this.Width / 2;
            double middleY = this.Height / 2;
            // Inverse of the centre scaling. With Width 200 and Scale 2, screen x 200 gives 100 +
            // 100 / 2 = 150.
            double ptx = middleX + ((point.X - middleX) / this.Scale);
            double pty = middleY + ((point.Y - middleY) / this.Scale);
            XY returnedPoint = new XY();
            returnedPoint.X = ptx;
            returnedPoint.Y = pty;
            return returnedPoint;
        }

        internal XY TransformFromPixelPointToWorld(XY pixelPoint)
        {
            if (this.View == ViewType.Discrete)
            {
                // The mosaic path always uses spherical mercator at OrthoZoom, whatever Projection
                // holds. Only the discrete path passes Projection.Name.
                return this.DiscreteImageInfo.TransformPointToWorld(pixelPoint, this.ObliqueZoom, this.Projection.Name);
            }
            else
            {
                return ProjectionSphericalMercator.FromPixel(this.OrthoZoom, pixelPoint);
            }
        }

        /// <summary>
        /// Returns the pixel point according to the provided world point
        /// World point can be an exact geographic point
        /// </summary>
        internal System.Drawing.Point TransformFromWorldToPixelPoint(XY worldPoint, bool precise)
        {
            if (this.View == ViewType.Discrete)
            {
                Mivolor.Controls.Geometries.Point point = new Mivolor.Controls.Geometries.Point(worldPoint.X, worldPoint.Y);
                if (this.DiscreteImageInfo.TransformPointToDiscreteImage(point, this.ObliqueZoom, this.Projection.Name, precise))
                {
                    return new System.Drawing.Point(Convert.ToInt32(point.ObliqueX), Convert.ToInt32(point.ObliqueY));
                }
                // If the image transform reports failure the result is (0, 0).
                return new System.Drawing.Point();
            }
            else	// Mosaic
            {
                XY pointTransformed = ProjectionSphericalMercator.ToPixel(this.OrthoZoom, worldPoint);
                return new System.Drawing.Point(Convert.ToInt32(pointTransformed.X), Convert.ToInt32(pointTransformed.Y));
            }
        }

        /// <summary>
        /// It returns the world point for the provided screen point
        /// </summary>
        public XY TransformFromScreenToWorld(System.Drawing.Point point)
        {
            XY returnedPoint;
            Mivolor.Controls.Geometries.Point pointTransformed = this.TransformFromScreenToPixelPoint(point);
            // The discrete view returns null when the image cannot place the point. Mosaic
            // coordinates are rounded to whole units.
            if (this.View == ViewType.Discrete)
            {
                XY _point = new XY((double)pointTransformed.ObliqueX, (double)pointTransformed.ObliqueY);
                XY resPoint = this.DiscreteImageInfo.TransformPointToWorld(_point, this.Projection.Name);
                if (resPoint == null) return null;
                returnedPoint = resPoint;
            }
            else
            {
                returnedPoint = new XY((double)Convert.ToInt32(pointTransformed.X),
                    (double)Convert.ToInt32(pointTransformed.Y));
            }
            return returnedPoint;
        }

        /// <summary>
        /// Returns the pixel point according to the provided screen point
        /// /!\ The given geographic coordinates are inexact because
        /// the screen point is not related to a dataset point
        /// </summary>
        public Mivolor.Controls.Geometries.Point TransformFromScreenToPixelPoint(System.Drawing.Point point)
        {
            XY scenePoint = this.TransformFromScreenToScene(point);
            return 	this.TransformFromSceneToPixelPoint(scenePoint);
        }

        /// <summary>
        /// Fill a geographic point using pixel coordinates
        /// </summary>
        internal void FillWorldPointUsingPixelPoint(Mivolor.Controls.Geometries.Point point)
        {
            // Only the discrete view needs this, because in the mosaic view
            // TransformFromSceneToPixelPoint already returns world X/Y. A failed transform leaves
            // X and Y as they were.
            if (this.View == ViewType.Discrete)
            {
                XY worldPoint = this.DiscreteImageInfo.TransformPointToWorld(new XY(point.ObliqueX, point.ObliqueY), this.Projection.Name);
                if (worldPoint != null)
                {
                    point.X = worldPoint.X;
                    point.Y = worldPoint.Y;
                }
            }
        }

        internal Mivolor.Controls.Geometries.Point TransformFromScreenToPixelPointAndWorldPoint(System.Drawing.Point location)
        {
            Mivolor.Controls.Geometries.Point pixelPoint = this.TransformFromScreenToPixelPoint(location);
            this.FillWorldPointUsingPixelPoint(pixelPoint);
            return pixelPoint;
        }
    }
}

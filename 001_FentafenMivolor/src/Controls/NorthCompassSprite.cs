/*
 * Draws a north-pointing compass for the map by rotating the compass icon into a new bitmap. The
 * rotation angle is the bearing between the map points under the screen's bottom-centre and
 * top-centre. The handler hooked to the map's orientation and view events in Initialize rebuilds
 * that bitmap, so the arrow follows the map as it turns or pans. UnregisterMap must remove the
 * same four subscriptions. The sprite takes no mouse input and shows no tooltip.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Windows.Forms;
using Fentafen.Mivolor.Geometries;
using Fentafen.Mivolor.Projections;

namespace Fentafen.Mivolor.Controls
{
    public class NorthCompassSprite : MapSpriteBase
    {
        /// <summary>
        /// Rebuilt as a new object on every update, and the previous instance is disposed, so
        /// callers of Bitmap should not hold on to an old reference.
        /// </summary>
        private Bitmap bitmap;
        private Image compassImage = Icons.compass;

        /// <summary>
        /// Subscribes before the first render so the Bitmap getter returns a drawn image as soon as
        /// construction ends.
        /// </summary>
        public NorthCompassSprite(Map map, int marginX, int marginY) : base(map, marginX, marginY)
        {
            Initialize();
            UpdateBitmap();
        }

        /// <summary>
        /// The margins are stored on the base class, and the icon is redrawn straight away.
        /// </summary>
        public void ChangeMargin(int marginX, int marginY)
        {
            this.MarginX = marginX;
            this.MarginY = marginY;
            UpdateBitmap();
        }

        /// <summary>
        /// Builds a transparent 32-bit ARGB canvas the size of the icon, with the icon's DPI, and
        /// draws the icon onto it rotated by the current bearing. The field is swapped to the new
        /// bitmap before the old one is disposed.
        /// </summary>
        private void UpdateBitmap()
        {
            Bitmap oldBitmap = bitmap;
            bitmap = new Bitmap((int) compassImage.Width, (int) compassImage.Height, PixelFormat.Format32bppArgb);
            Graphics graphics = Graphics.FromImage(bitmap);
            graphics.Clear(Color.Transparent);
            bitmap.SetResolution((float) compassImage.HorizontalResolution, (float) compassImage.VerticalResolution);
            // Translate to the centre, rotate, then translate back, so the icon turns about its
            // own centre and not its top-left corner; the corners can be clipped because the
            // canvas is not enlarged.
            graphics.TranslateTransform(compassImage.Width/2f, compassImage.Height/2f);
            graphics.RotateTransform(CalculateBearing());
            graphics.TranslateTransform(-(float) compassImage.Width/2f, -(float) compassImage.Height/2f);
            graphics.DrawImageUnscaled(compassImage, new System.Drawing.Point(0, 0));
            graphics.Dispose();
            if (oldBitmap != null)
                oldBitmap.Dispose();
        }

        /// <summary>
        /// Maps the bottom-centre and top-centre screen pixels to map coordinates, converts both to
        /// latitude/longitude, and computes the initial great-circle bearing from bottom to top. It
        /// returns 360 minus that bearing so the icon counter-rotates. For example, if screen-up
        /// faces east (bearing 90), it returns 270, and the arrow turns to point left, which is
        /// where north now lies. It returns 0, an unrotated icon, when either point can't be mapped
        /// or anything throws.
        /// </summary>
        private float CalculateBearing()
        {
            try
            {
                Fentafen.Mivolor.Geometries.Point point1 = new System.Drawing.Point(this.Map.Width/2, this.Map.Height).TransformPoint(this.Map, null);
                Fentafen.Mivolor.Geometries.Point point2 = new System.Drawing.Point(this.Map.Width/2, 0).TransformPoint(this.Map, null);
                if (point1 != null && point2 != null)
                {
                    XY xy1 = Projection.SphericalMercator.ToLatLon(point1.XY);
                    XY xy2 = Projection.SphericalMercator.ToLatLon(point2.XY);
                    // Degrees to radians (pi/180); X is used as longitude and Y as latitude
                    // throughout.
                    xy1.X *= 0.017453292519943295;
                    xy1.Y *= 0.017453292519943295;
                    xy2.X *= 0.017453292519943295;
                    xy2.Y *= 0.017453292519943295;
                    // Standard bearing terms: y = sin(dLon)·cos(lat2), x = cos(lat1)·sin(lat2) −
                    // sin(lat1)·cos(lat2)·cos(dLon).
                    double y1 = Math.Sin(xy2.X - xy1.X)*Math.Cos(xy2.Y);
                    double num = Math.Cos(xy1.Y)*Math.Sin(xy2.Y) - Math.Sin(xy1.Y)*Math.Cos(xy2.Y)*Math.Cos(xy2.X - xy1.X);
                    double y2 = Math.Atan2(y1, num) * (180.0/Math.PI);
                    // Atan2 gives (-180, 180]; adding 360 and taking the remainder maps it into
                    // [0, 360). For example, -30 becomes 330, and the method returns 30. A bearing
                    // of 0 returns 360, which draws the same as 0.
                    double y3 = y2 + 360.0;
                    double num1 = y3%360.0;
                    return (float) (360.0 - num1);
                }
                else
                    return 0.0f;
            }
            catch (Exception ex)
            {
                // Failures are only logged as a warning, and the compass falls back to pointing
                // straight up.
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_WARN, ex.ToString());
                return 0.0f;
            }
        }

        private void Initialize()
        {
            this.Map.OrientationChanged +=
                new OrientationChangedEventHandler(this.Map_OrientationChanged);
            this.Map.InternalOrientationChanged +=
                new OrientationChangedEventHandler(this.Map_OrientationChanged);
            this.Map.ViewChanged +=
                new ViewChangedEventHandler(this.Map_OrientationChanged);
            this.Map.InternalViewChanged +=
                new ViewChangedEventHandler(this.Map_OrientationChanged);
        }



        /// <summary>
        /// One handler serves all four events; each map change, however small, redraws the whole
        /// bitmap.
        /// </summary>
        private void Map_OrientationChanged(object sender, EventArgs e)
        {
            this.UpdateBitmap();
        }


        public override Bitmap Bitmap
        {
            get { return this.bitmap; }
        }

        /// <summary>
        /// Every mouse handler returns false, so the compass never claims a mouse event.
        /// </summary>
        public override bool OnMouseDown(MouseEventArgs e)
        {
            return false;
        }


        public override bool OnMouseMove(MouseEventArgs e)
        {
            return false;
        }

        public override bool OnMouseUp(MouseEventArgs e)
        {
            return false;
        }

        /// <summary>
        /// Delegates to OnMouseDown, which returns false.
        /// </summary>
        public override bool OnMouseClick(MouseEventArgs e)
        {
            return this.OnMouseDown(e);
        }

        public override bool OnMouseDoubleClick(MouseEventArgs e)
        {
            return false;
        }

        public override string GetToolTip(int x, int y)
        {
            return string.Empty;
        }

        /// <summary>
        /// Pressed is always false, and the setter ignores the value.
        /// </summary>
        public override bool Pressed
        {
            get { return false; }
            set { }
        }

        /// <summary>
        /// Mirrors Initialize exactly; if an event is added there but not removed here, the map
        /// keeps calling this sprite after it is dropped.
        /// </summary>
        public override void UnregisterMap()
        {
            this.Map.OrientationChanged -=
        new OrientationChangedEventHandler(this.Map_OrientationChanged);
            this.Map.InternalOrientationChanged -=
        new OrientationChangedEventHandler(this.Map_OrientationChanged);
            this.Map.ViewChanged -=
        new ViewChangedEventHandler(this.Map_OrientationChanged);
            this.Map.InternalViewChanged -=
        new ViewChangedEventHandler(this.Map_OrientationChanged);
        }
    }
}

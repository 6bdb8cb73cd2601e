/*
 * Draws a north arrow as a map sprite: a compass icon rotated so that its top points to geographic
 * north for the current view. The constructor subscribes to the map's orientation and view change
 * events, and each of them redraws the bitmap from the map's current MapMode. UnregisterMap
 * removes the same four subscriptions. The rotation comes from the bearing between the world
 * points under the bottom-centre and top-centre of the screen. The sprite handles no mouse input
 * and shows no tooltip.
 */
using System.Drawing;
using System.Windows.Forms;
using Mivolor.Controls.Geometries;
using XY = Mivolor.Controls.Geometries.Point;
using System.Drawing.Imaging;

namespace Mivolor.Controls
{
    public class NorthCompassSprite : MapSpriteBase
    {
        #region Variables

        /// <summary>
        /// Rebuilt on every update; the Bitmap property returns the latest one.
        /// </summary>
        private Bitmap bitmap;

        /// <summary>
        /// Source icon used by every redraw; its size and resolution define the sprite bitmap.
        /// </summary>
        Image compassImage = Icons.compass;

        #endregion

        #region Constructor

        public NorthCompassSprite(Map map, int marginX, int marginY)
            : base(map, marginX, marginY)
        {
            // Subscribes first, then draws once so that Bitmap is set before any map event
            // arrives.
            Initialize(); 
            UpdateBitmap(map.MapMode);              
        }

        #endregion

        #region Public methods
		
		/// <summary>
        /// Change the margins from corner
        /// </summary>
        public void ChangeMargin(int marginX, int marginY)
        {
            MarginX = marginX;
            MarginY = marginY;
            UpdateBitmap(this.Map.MapMode);
        }
        /// <summary>
        /// create bitmap
        /// </summary>
        public void UpdateBitmap(MapMode mapMode)
        {
            // A new transparent 32-bit ARGB bitmap of the icon's size is built on each call. It
            // takes the icon's resolution so DrawImageUnscaled draws the icon at its natural size.
            bitmap = new Bitmap(compassImage.Width, compassImage.Height, PixelFormat.Format32bppArgb);            
            Graphics graphics = Graphics.FromImage(bitmap);
            graphics.Clear(Color.Transparent);
			bitmap.SetResolution(compassImage.HorizontalResolution, compassImage.VerticalResolution);
			
			// translate
            graphics.TranslateTransform(compassImage.Width / 2.0f, compassImage.Height / 2.0f);

            //rotate through image center
            graphics.RotateTransform(CalculateBearing(mapMode));

            // translate back
            graphics.TranslateTransform(-compassImage.Width / 2.0f, -compassImage.Height / 2.0f);

            // The earlier transforms move the origin to the centre, rotate by the bearing and move
            // back, so the icon turns about its centre.
            graphics.DrawImageUnscaled(compassImage, new System.Drawing.Point(0, 0));            
            graphics.Dispose();
        }

        /// <summary>
        /// Computes the initial great-circle bearing from the bottom-centre world point to the
        /// top-centre one as atan2(sin Δlon·cos lat2, cos lat1·sin lat2 − sin lat1·cos lat2·cos
        /// Δlon) and returns 360 minus it. For example, when screen-up faces east (bearing 90) the
        /// icon rotates by 270, which is 90 degrees counter-clockwise, so it points north.
        /// </summary>
        private float CalculateBearing(MapMode mapMode)
        {
            try
            {
                XY pointBottom = mapMode.TransformFromScreenToPixelPointAndWorldPoint(new System.Drawing.Point(mapMode.Width / 2, mapMode.Height));
                XY pointTop = mapMode.TransformFromScreenToPixelPointAndWorldPoint(new System.Drawing.Point(mapMode.Width / 2, 0));

                if ((pointBottom != null) && ((pointTop != null)))
                {
                    // Screen points become world points, which are then converted from spherical
                    // Mercator to degrees, with X as longitude and Y as latitude.
                    Fentafen.Mivolor.XY worldPoint1 = ProjectionOsr.SphericalMercator.ToLatLon(pointBottom.XY);
                    Fentafen.Mivolor.XY worldPoint2 = ProjectionOsr.SphericalMercator.ToLatLon(pointTop.XY);

                    // Converts degrees to radians for the trigonometric functions.
                    worldPoint1.X *= 0.017453292519943295;
                    worldPoint1.Y *= 0.017453292519943295;
                    worldPoint2.X *= 0.017453292519943295;
                    worldPoint2.Y *= 0.017453292519943295;
                    double value1 = System.Math.Sin(worldPoint2.X - worldPoint1.X) * System.Math.Cos(worldPoint2.Y);
                    double value2 = (System.Math.Cos(worldPoint1.Y) * System.Math.Sin(worldPoint2.Y)) - (System.Math.Sin(worldPoint1.Y) * System.Math.Cos(worldPoint2.Y) * System.Math.Cos(worldPoint2.X - worldPoint1.X));

                    double angle = System.Math.Atan2(value1, value2) * (180 / System.Math.PI);
                    // Adding 360 before the modulo maps the -180..180 range of atan2 to 0..360.
                    // For example, -30 becomes 330 and the method returns 30, while a north-up
                    // view returns 360, which is the same as no rotation.
                    angle = (angle + 360) % 360;
                    return (float)(360 - angle);
                }
                // If either screen point cannot be transformed, or any step throws, the icon is
                // drawn unrotated; exceptions are logged as warnings.
                return 0;
            }
            catch (System.Exception ex)
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_WARN, ex.ToString());
                return 0;
            }
        }


        /// <summary>
        /// Map bitmap
        /// </summary>
        public override Bitmap Bitmap
        {
            get { return bitmap; }
        }

        /// <summary>
        /// Handle mouse down (not implemented)
        /// </summary>
        /// <param name="e"></param>
        /// <returns></returns>
        public override bool OnMouseDown(MouseEventArgs e)
        {
            return false;
        }

        /// <summary>
        /// Handle mouse move (not implemented)
        /// </summary>
        /// <param name="e"></param>
        /// <returns></returns>
        public override bool OnMouseMove(MouseEventArgs e)
        {
            return false;
        }

        /// <summary>
        /// Handle mouse up (not implemented)
        /// </summary>
        /// <param name="e"></param>
        /// <returns></returns>
        public override bool OnMouseUp(MouseEventArgs e)
        {
            return false;
        }

        /// <summary>
        /// Handle mouse click (not implemented)
        /// </summary>
        /// <param name="e">MouseEventArgs</param>
        /// <returns>bool</returns>
        public override bool OnMouseClick(MouseEventArgs e)
        {
            // Delegates to OnMouseDown, so a click is also reported as unhandled.
            return this.OnMouseDown(e);
        }

        /// <summary>
        /// Handle mouse double click (not implemented)
        /// </summary>
        /// <param name="e">MouseEventArgs</param>
        /// <returns>bool</returns>
        public override bool OnMouseDoubleClick(MouseEventArgs e)
        {
            return false;            
        }

        /// <summary>
        /// Retrieve tool text (no tooltip)
        /// </summary>
        /// <param name="x"></param>
        /// <param name="y"></param>
        /// <returns></returns>
        public override string GetToolTip(int x, int y)
        {
            return string.Empty;
        }

        /// <summary>
        /// Flag indicating show as pressed (not used)
        /// </summary>
        public override bool Pressed
        {
            // Always reports not pressed, and assignments are ignored.
            get
            {
                return false;
            }
            set
            {
            }
        }

        /// <summary>
        /// Unregister map
        /// </summary>
        public override void UnregisterMap()
        {            
            // Removes the handler from the same four events that Initialize subscribes to, so the
            // map no longer holds references to this sprite.
            this.Map.OrientationChanged -= Map_OrientationChanged;
            this.Map.InternalOrientationChanged -= Map_OrientationChanged;
            this.Map.ViewChanged -= Map_OrientationChanged;
            this.Map.InternalViewChanged -= Map_OrientationChanged;
        }

        #endregion

        #region Private methods

        private void Initialize()
        {
            this.Map.OrientationChanged += Map_OrientationChanged;
            this.Map.InternalOrientationChanged += Map_OrientationChanged;
            this.Map.ViewChanged += Map_OrientationChanged;
            this.Map.InternalViewChanged += Map_OrientationChanged;
        }

        /// <summary>
        /// Orientation changes and view changes both redraw the icon, because panning or zooming
        /// can also change which way north lies on the screen.
        /// </summary>
        private void Map_OrientationChanged(object sender, System.EventArgs e)
        {
            UpdateBitmap(this.Map.MapMode);
        }

        #endregion
    }
}

using System;
using System.Drawing;
using System.Windows.Forms;

namespace Mivolor.Controls
{
    /// <summary>
    /// Sprite for changing the orientation of the map
    /// </summary>
    public class ChangeOrientationSprite : MapSpriteBase
    {
        /// <summary>
        /// Each direction has an on image for the current orientation and an off image for the
        /// rest; DrawSubButton skips a direction if either is null.
        /// </summary>
        Image _orthoImageOn = Icons.arrow_O_on;
        Image _orthoImageOff = Icons.arrow_O;
        Image _northImageOn = Icons.arrow_N_on;
        Image _northImageOff = Icons.arrow_N;
        Image _southImageOn = Icons.arrow_S_on;
        Image _southImageOff = Icons.arrow_S;
        Image _westImageOn = Icons.arrow_W_on;
        Image _westImageOff = Icons.arrow_W;
        Image _eastImageOn = Icons.arrow_E_on;
        Image _eastImageOff = Icons.arrow_E;

        /// <summary>
        /// The five 25x25 cells form a plus inside the 75x75 bitmap: ortho in the centre at
        /// (25,25), north above, south below, west left and east right. Hit tests use these same
        /// rectangles, so moving one moves both the drawing and its clickable area.
        /// </summary>
        Rectangle _orthoImageLocation = new Rectangle(25, 25, 25, 25);
        Rectangle _northImageLocation = new Rectangle(25, 0, 25, 25);
        Rectangle _southImageLocation = new Rectangle(25, 50, 25, 25);
        Rectangle _westImageLocation = new Rectangle(0, 25, 25, 25);
        Rectangle _eastImageLocation = new Rectangle(50, 25, 25, 25);

        string _orthoToolTipText = "Change orientation to ortho";
        string _northToolTipText = "Change orientation to north";
        string _southToolTipText = "Change orientation to south";
        string _westToolTipText = "Change orientation to west";
        string _eastToolTipText = "Change orientation to east";

        /// <summary>
        /// 75 matches three 25-pixel cells per side; enlarge it if any location rectangle is moved
        /// outside 0..75.
        /// </summary>
        Bitmap _bitmap = new Bitmap(75, 75, System.Drawing.Imaging.PixelFormat.Format32bppArgb);

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="map">Map to which this sprite should be added</param>
        /// <param name="marginX">Margin in pixels passed to MapSpriteBase</param>
        /// <param name="marginY">Margin in pixels passed to MapSpriteBase</param>
        public ChangeOrientationSprite(Map map, int marginX, int marginY) : base(map, marginX, marginY)
        {
            // Initialize draws once and subscribes; UpdateBitmap then draws again so the bitmap
            // matches the map's orientation when construction ends.
            Initialize();
            this.UpdateBitmap();
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="map">Map to which this sprite should be added</param>
        /// <param name="marginX">Margin in pixels passed to MapSpriteBase</param>
        /// <param name="marginY">Margin in pixels passed to MapSpriteBase</param>
        /// <param name="rightAnchored">Is sprite anchored at right side? passed to MapSpriteBase</param>
        /// <param name="bottomAnchored">Is sprite anchored at bottom side? passed to MapSpriteBase</param>
        public ChangeOrientationSprite(Map map, int marginX, int marginY, bool rightAnchored, bool bottomAnchored)
            : base(map, marginX, marginY, rightAnchored, bottomAnchored)
        {
            Initialize();
            this.UpdateBitmap();
        }

        /// <summary>
        /// Initializes the sprite
        /// </summary>
        public void Initialize()
        {
            // Called directly first so the sprite shows the current orientation before any change
            // event arrives.
            OnOrientationChanged(this.Map, new OrientationEventArgs(this.Map.Orientation));

            // Both the public and the internal orientation events redraw the sprite, so changes
            // made either way are shown.
            this.Map.OrientationChanged += new OrientationChangedEventHandler(OnOrientationChanged);
            this.Map.InternalOrientationChanged += new OrientationChangedEventHandler(OnOrientationChanged);
        }

        public override void UnregisterMap()
        {
            // Removal works with a new delegate because delegates to the same method on the same
            // instance compare equal.
            this.Map.OrientationChanged -= new OrientationChangedEventHandler(OnOrientationChanged);
            this.Map.InternalOrientationChanged -= new OrientationChangedEventHandler(OnOrientationChanged);
        }

        /// <summary>
        /// Indicates if the sprite is pressed or not.
        /// </summary>
        public override bool Pressed
        {
            // The sprite keeps no pressed state; its look follows only the map orientation.
            set
            {
                // Do nothing
            }

            get
            {
                // Not used
                return false;
            }
        }

        /// <summary>
        /// Returns the graphical representation of the sprite (passed to Map).
        /// </summary>
        public override Bitmap Bitmap { get { return _bitmap; } }

        /// <summary>
        /// Processes a mouse down event
        /// </summary>
        /// <param name="mouseEvent">MouseEvent to process</param>
        /// <returns>If no change occured returns false, else true</returns>
        public override bool OnMouseDown(MouseEventArgs e)
        {
            // Down only claims the event when it lands on a direction cell, so clicks in the empty
            // corners of the 75x75 square pass to the map. The orientation changes on mouse up.
            if (_orthoImageLocation.Contains(e.Location))
                return true;

            if (_northImageLocation.Contains(e.Location))
                return true;

            if (_southImageLocation.Contains(e.Location))
                return true;

            if (_westImageLocation.Contains(e.Location))
                return true;

            if (_eastImageLocation.Contains(e.Location))
                return true;

            return false;
        }
        /// <summary>
        /// Processes a mouse move event
        /// </summary>
        /// <param name="mouseEvent">MouseEvent to process</param>
        /// <returns>If no change occured returns false, else true</returns>
        public override bool OnMouseMove(MouseEventArgs e)
        {
            // Always pass to parent
            return false;
        }

        /// <summary>
        /// Processes a mouse up event
        /// </summary>
        /// <param name="mouseEvent">MouseEvent to process</param>
        /// <returns>If no change occured returns false, else true</returns>
        public override bool OnMouseUp(MouseEventArgs e)
        {
            // Map.Orientation is set only on mouse up, and only when the release is on a direction
            // cell; a release over a corner changes nothing and returns false.
            if (Map != null)
            {
                if (_orthoImageLocation.Contains(e.Location))
                {
                    Map.Orientation = OrientationType.Ortho;

                    return true;
                }

                if (_northImageLocation.Contains(e.Location))
                {
                    Map.Orientation = OrientationType.North;

                    return true;
                }

                if (_southImageLocation.Contains(e.Location))
                {
                    Map.Orientation = OrientationType.South;

                    return true;
                }

                if (_eastImageLocation.Contains(e.Location))
                {
                    Map.Orientation = OrientationType.East;

                    return true;
                }

                if (_westImageLocation.Contains(e.Location))
                {
                    Map.Orientation = OrientationType.West;

                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Processes a mouse click event
        /// </summary>
        /// <param name="mouseEvent">MouseEvent to process</param>
        /// <returns>If no change occured returns false, else true</returns>
        public override bool OnMouseClick(MouseEventArgs e)
        {
            // Click and double click only claim the event over a cell and never change orientation
            // themselves, so a click does not set it twice.
            return OnMouseDown(e);
        }

        /// <summary>
        /// Processes a mouse double click event
        /// </summary>
        /// <param name="mouseEvent">MouseEvent to process</param>
        /// <returns>If no change occured returns false, else true</returns>
        public override bool OnMouseDoubleClick(MouseEventArgs e)
        {
            return OnMouseDown(e);
        }

        /// <summary>
        /// Gets the text of the tooltip when mouse is over this sprite.
        /// </summary>
        /// <param name="x">X coordinate of the mouse in the coordinate system of the map</param>
        /// <param name="y">Y coordinate of the mouse in the coordinate system of the map</param>
        /// <returns>the tooltip text</returns>
        public override string GetToolTip(int x, int y)
        {
            // x and y are tested against the sprite-local rectangles; an empty string is returned
            // for the corners.
            if (_orthoImageLocation.Contains(x, y))
                return _orthoToolTipText;

            if (_northImageLocation.Contains(x, y))
                return _northToolTipText;

            if (_southImageLocation.Contains(x, y))
                return _southToolTipText;

            if (_westImageLocation.Contains(x, y))
                return _westToolTipText;

            if (_eastImageLocation.Contains(x, y))
                return _eastToolTipText;

            return String.Empty;
        }

        /// <summary>
        /// Called when the orientation of the map has changed
        /// </summary>
        /// <param name="sender">Sender of the event</param>
        /// <param name="e">OrientationEventArgs</param>
        private void OnOrientationChanged(object sender, OrientationEventArgs e)
        {
            UpdateBitmap();
        }

        /// <summary>
        /// Updates the graphical representation of this sprite
        /// </summary>
        private void UpdateBitmap()
        {
            Graphics g = Graphics.FromImage(_bitmap);
            // Clearing to transparent is needed because the same bitmap is reused and the corners
            // must stay see-through.
            g.Clear(Color.Transparent);

            DrawSubButton(g, OrientationType.Ortho, _orthoImageOn, _orthoImageOff, _orthoImageLocation);
            DrawSubButton(g, OrientationType.North, _northImageOn, _northImageOff, _northImageLocation);
            DrawSubButton(g, OrientationType.South, _southImageOn, _southImageOff, _southImageLocation);
            DrawSubButton(g, OrientationType.West, _westImageOn, _westImageOff, _westImageLocation);
            DrawSubButton(g, OrientationType.East, _eastImageOn, _eastImageOff, _eastImageLocation);

            // Tells the owner to repaint after every redraw, including the one during
            // construction.
            OnMapSpriteImageChanged(new System.EventArgs());
        }
        /// <summary>
        /// Draws a subbutton of this sprite
        /// </summary>
        /// <param name="g">Graphics to draw on</param>
        /// <param name="orient">Orientation of the submeny</param>
        /// <param name="imageon">an image depicting the submenu on state</param>
        /// <param name="imageoff">an image depicting the submenu off state</param>
        /// <param name="rect">the rectangle to draw the submenu</param>
        private void DrawSubButton(Graphics g, OrientationType orient, Image imageon, Image imageoff, Rectangle rect)
        {
            if (imageoff == null || imageon == null) return;
            if (Map == null)
            {
                g.DrawImageUnscaled(imageoff, rect.Location);
                return;
            }

            // Only the cell matching the map's current orientation uses its on image.
            Image img = Map.Orientation == orient ? imageon : imageoff;
            g.DrawImageUnscaled(img, rect.Location);
        }
    }
}

/*
 * Renders a 75x75 compass-style sprite of five 25x25 sub-buttons (ortho in the centre, with north,
 * south, west and east around it) and lets the user set the map's orientation by clicking one of
 * them. The bitmap is redrawn at construction and whenever the map raises either orientation
 * event. Each redraw shows the "on" image for the button that matches Map.Orientation, then raises
 * MapSpriteImageChanged so the host can repaint. Mouse down, click and double click only report
 * whether a sub-button was hit; the orientation itself changes on mouse up. The same rectangles
 * serve as drawing positions in the bitmap and as hit and tooltip areas.
 */
using System;

using System.Drawing;
using System.Windows.Forms;

namespace Fentafen.Mivolor.Controls
{
    public class ChangeOrientationSprite : MapSpriteBase
    {

        #region Variables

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
        /// Each rectangle is both where its image is drawn in _bitmap and its hit area. The five
        /// cells form a plus inside a 3x3 grid, so the corners, e.g. (10,10), hit nothing.
        /// Rectangle.Contains excludes the right and bottom edges, so (50,25) is in the east cell
        /// but (75,25) is outside.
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
        /// Holds the composited buttons. Its size matches the 3x3 grid of 25-pixel cells, and the
        /// ARGB format keeps the cleared background transparent.
        /// </summary>
        Bitmap _bitmap = new Bitmap(75, 75, System.Drawing.Imaging.PixelFormat.Format32bppArgb);

        #endregion

        #region Constructor(s)

        public ChangeOrientationSprite(Map map, int marginX, int marginY)
            : base(map, marginX, marginY)
        {
            this.Initialize();
            this.UpdateBitmap();
        }

        public ChangeOrientationSprite(Map map, int marginX, int marginY, bool rightAnchored, bool bottomAnchored)
            : base(map, marginX, marginY, rightAnchored, bottomAnchored)
        {
            this.Initialize();
            this.UpdateBitmap();
        }

        #endregion

        #region Methods

        /// <summary>
        /// Calls the handler once first so the bitmap matches the current orientation, then
        /// subscribes to both the public and the internal orientation events. It reads
        /// Map.Orientation, so the map must not be null here.
        /// </summary>
        public void Initialize()
        {
            this.OnOrientationChanged(this.Map, new OrientationEventArgs(this.Map.Orientation));
            this.Map.OrientationChanged += new OrientationChangedEventHandler(OnOrientationChanged);
            this.Map.InternalOrientationChanged += new OrientationChangedEventHandler(OnOrientationChanged);
        }

        #region IMapSprite

        /// <summary>
        /// Removing with a new delegate works because delegates compare equal by target and method.
        /// This undoes one subscription per event made by Initialize.
        /// </summary>
        public override void UnregisterMap()
        {
            this.Map.OrientationChanged -= new OrientationChangedEventHandler(OnOrientationChanged);
            this.Map.InternalOrientationChanged -= new OrientationChangedEventHandler(OnOrientationChanged);
        }

        /// <summary>
        /// The sprite keeps no pressed state: the getter always returns false and assignments are
        /// ignored.
        /// </summary>
        public override bool Pressed
        {
            get
            {
                return false;
            }
            set
            {
            }
        }

        public override System.Drawing.Bitmap Bitmap
        {
            get
            {
                return _bitmap;
            }
        }

        /// <summary>
        /// Returns true when the point lies in any sub-button, so the press is consumed without
        /// changing anything. Corners and points outside the cross return false.
        /// </summary>
        public override bool OnMouseDown(System.Windows.Forms.MouseEventArgs e)
        {
            if (_orthoImageLocation.Contains(e.Location))
                return true;
            else if (_northImageLocation.Contains(e.Location))
                return true;
            else if (_southImageLocation.Contains(e.Location))
                return true;
            else if (_westImageLocation.Contains(e.Location))
                return true;
            else if (_eastImageLocation.Contains(e.Location))
                return true;
            return false;
        }

        public override bool OnMouseMove(System.Windows.Forms.MouseEventArgs e)
        {
            return false;
        }

        /// <summary>
        /// Applies the orientation of the sub-button under the point; for example, a release at
        /// (60,30) lands in the east cell and sets East. Returns false when there is no map or the
        /// point is outside every cell.
        /// </summary>
        public override bool OnMouseUp(System.Windows.Forms.MouseEventArgs e)
        {
            if (this.Map != null)
            {
                if (_orthoImageLocation.Contains(e.Location))
                {
                    this.Map.Orientation = OrientationType.Ortho;
                    return true;
                }
                else if (_northImageLocation.Contains(e.Location))
                {
                    this.Map.Orientation = OrientationType.North;
                    return true;
                }
                else if (_southImageLocation.Contains(e.Location))
                {
                    this.Map.Orientation = OrientationType.South;
                    return true;
                }
                else if (_eastImageLocation.Contains(e.Location))
                {
                    this.Map.Orientation = OrientationType.East;
                    return true;
                }
                else if (_westImageLocation.Contains(e.Location))
                {
                    this.Map.Orientation = OrientationType.West;
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Clicks and double clicks are only consumed when they hit a sub-button; they never change
        /// the orientation themselves.
        /// </summary>
        public override bool OnMouseClick(System.Windows.Forms.MouseEventArgs e)
        {
            return this.OnMouseDown(e);
        }

        public override bool OnMouseDoubleClick(System.Windows.Forms.MouseEventArgs e)
        {
            return this.OnMouseDown(e);
        }

        /// <summary>
        /// Returns an empty string outside the five cells, including the corners.
        /// </summary>
        public override string GetToolTip(int x, int y)
        {
            if (_orthoImageLocation.Contains(x, y))
                return _orthoToolTipText;
            else if (_northImageLocation.Contains(x, y))
                return _northToolTipText;
            else if (_southImageLocation.Contains(x, y))
                return _southToolTipText;
            else if (_eastImageLocation.Contains(x, y))
                return _eastToolTipText;
            else if (_westImageLocation.Contains(x, y))
                return _westToolTipText;
            return string.Empty;
        }
                
        #endregion

        private void OnOrientationChanged(object sender, OrientationEventArgs e)
        {
            this.UpdateBitmap();
        }
        /// <summary>
        /// Clears to transparent first so a previously highlighted button does not stay lit. It
        /// then draws all five cells and raises MapSpriteImageChanged.
        /// </summary>
        private void UpdateBitmap()
        {
            Graphics g = Graphics.FromImage(_bitmap);
            g.Clear(Color.Transparent);
            DrawSubButton(g, OrientationType.Ortho,_orthoImageOn, _orthoImageOff, _orthoImageLocation);
            DrawSubButton(g, OrientationType.North,_northImageOn, _northImageOff, _northImageLocation);
            DrawSubButton(g, OrientationType.South,_southImageOn, _southImageOff, _southImageLocation);
            DrawSubButton(g, OrientationType.West,_westImageOn, _westImageOff, _westImageLocation);
            DrawSubButton(g, OrientationType.East,_eastImageOn, _eastImageOff, _eastImageLocation);
            OnMapSpriteImageChanged(new EventArgs());
        }

        /// <summary>
        /// Skips the cell if either image is missing. With no map, every cell shows its off image;
        /// otherwise only the cell whose orientation equals Map.Orientation shows its on image.
        /// </summary>
        private void DrawSubButton(Graphics g,OrientationType orient, Image imageon, Image imageoff, Rectangle rect)
        {
            if (imageoff != null && imageon != null)
            {
                if (this.Map == null)
                {
                    g.DrawImageUnscaled(imageoff, rect.Location);
                    return;
                }

                g.DrawImageUnscaled(this.Map.Orientation==orient?imageon:imageoff, rect.Location);
                    
            }
        }
	        
        #endregion
    }
}

using System;



using System.Drawing;



namespace Fentafen.Mivolor

{
    /// <summary>

    /// Single Feature text style class

    /// </summary>

    public class TextStyle

    {

        /// <summary>
        /// Each instance creates its own Arial 13 font and a white halo pen 3.5 wide; text defaults
        /// to black.
        /// </summary>
        private Font _font = new Font(new FontFamily("Arial"), 13.0f);

        private Color _fontColor = Color.Black;

        private Pen _haloPen = new Pen(Color.White, 3.5f);

        /// <summary>

        /// Constructor

        /// </summary>

        public TextStyle()

        {}

        /// <summary>

        /// Constructor, with font, text color and halo

        /// </summary>

        /// <param name="font"></param>

        /// <param name="fontColor"></param>

        /// <param name="haloPen"></param>

        public TextStyle(Font font, Color fontColor, Pen haloPen)

        {

            // The font and pen are stored by reference, so later changes to the passed objects
            // show here.
            this._font = font;

            this._fontColor = fontColor;

            this._haloPen = haloPen;

        }

        /// <summary>

        /// Gets or sets font for single Text

        /// </summary>

        public Font Font

        {

            get { return _font; }

            set { _font = value; }

        }

        /// <summary>

        /// Gets or sets font color for single Text

        /// </summary>

        public Color FontColor

        {

            get { return _fontColor; }

            set { _fontColor = value; }

        }

        /// <summary>

        /// Gets or sets Halo for single Text

        /// </summary>

        public Pen HaloPen

        {

            get { return _haloPen; }

            set { _haloPen = value; }

        }

    }

}

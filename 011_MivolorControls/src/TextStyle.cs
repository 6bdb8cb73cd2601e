/*
 * Holds the settings used to draw a text label: a System.Drawing font, colour and halo pen, plus a
 * WPF Typeface. The class keeps the Typeface matched to the font. Setting Font, or using the
 * three-argument constructor, rebuilds the Typeface with DrawingUtils.ConvertFont; the default
 * Typeface is built directly as normal-weight Arial.
 */
using System.Drawing;
using System.Windows;

namespace Mivolor.Controls
{
    public class TextStyle
	{
        private System.Drawing.Font _font = new System.Drawing.Font(new System.Drawing.FontFamily("Arial"), 13f);
        private System.Drawing.Color _fontColor = System.Drawing.Color.Black;
        /// <summary>
        /// The outline drawn around text, white and 3.5 units wide by default.
        /// </summary>
        private System.Drawing.Pen _haloPen = new System.Drawing.Pen(System.Drawing.Color.White, 3.5f);
        private System.Windows.Media.Typeface _typeface = new System.Windows.Media.Typeface(new System.Windows.Media.FontFamily("Arial"), System.Windows.FontStyles.Normal, System.Windows.FontWeights.Normal, System.Windows.FontStretches.Normal);
        
		public TextStyle()
		{
		}

        public TextStyle(System.Drawing.Font font, System.Drawing.Color fontColor, System.Drawing.Pen haloPen)
		{
			_font = font;
			_fontColor = fontColor;
			_haloPen = haloPen;
            // Derived from the given font so the two font representations agree.
            _typeface = DrawingUtils.ConvertFont(font);
		}
		 
		public System.Drawing.Font Font
		{
			get { return _font; }
			set 
            { 
                _font = value;
                _typeface = DrawingUtils.ConvertFont(value);
            }
		}

        /// <summary>
        /// Read-only; change it by setting Font.
        /// </summary>
        public System.Windows.Media.Typeface Typeface
        {
            get { return _typeface; }
        }
		
		public System.Drawing.Color FontColor
		{
			get { return _fontColor; }
			set { _fontColor = value; }
		}
		
 		public System.Drawing.Pen HaloPen
		{
			set { _haloPen = value; }
			get { return _haloPen; }
		}
	}
}

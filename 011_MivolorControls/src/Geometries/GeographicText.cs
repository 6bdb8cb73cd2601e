/*
 * A point geometry that also carries a label string and a rotation; the constructor takes position
 * and oblique coordinates from an existing point through Point's copy constructor, and rotation
 * starts at 0.
 */
namespace Mivolor.Controls.Geometries
{
    public class GeographicText : Point
    {
        #region Feld
        private float _rotation;
        private string _text = string.Empty;
        #endregion

        #region Constructor
        public GeographicText(Point p, string text)
            : base(p)
        {
            _text = text;
        }
        #endregion

        #region Public Properties
        public string Text
        {
            get { return _text; }
            set { _text = value; }
        }

        public float Rotation
        {
            get { return _rotation; }
            set { _rotation = value; }
        }
        #endregion

    }
}

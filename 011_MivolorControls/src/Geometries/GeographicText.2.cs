/*
 * A map point that also carries a text string and a float rotation. Both are plain read-write
 * values stored alongside the position passed to the base constructor.
 */
namespace Mivolor.Controls.Geometries
{
    public class GeographicText : Point
    {
        private string _text = string.Empty;
        private float _rotation = 0;
        public GeographicText(Point p, string text)
            : base(p)
        {
            _text = text;
        }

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
    }
}

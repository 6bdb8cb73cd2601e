namespace Fentafen.Mivolor.Geometries
{
    /// <summary>
    /// It places a string at a position of a map or image.
    /// </summary>
    public class GeographicText : Point
    {
        #region Members

        /// <summary>
        /// The constructor always overwrites this initial value, so a null text argument leaves
        /// Text null rather than empty.
        /// </summary>
        private string _text = string.Empty;
        /// <summary>
        /// The constructor does not set this, so a new label starts at 0 until Rotation is
        /// assigned.
        /// </summary>
        private float _rotation;

        #endregion

        #region Constructors

        /// <summary>
        /// Instantiates a new intance of the class 
        /// given a location and a string.
        /// </summary>
        /// <param name="p">Point of the location.</param>
        /// <param name="text">Text.</param>
        public GeographicText(Point p, string text) : base(p)
        {
            _text = text;
        }


        #endregion

        #region Properties

        /// <summary>
        /// Gets or sets the text.
        /// </summary>
        public string Text
        {
            get { return _text; }
            set { _text = value; }
        }

        /// <summary>
        /// Gets or sets the rotation.
        /// </summary>
        public float Rotation
        {
            get { return _rotation; }
            set { _rotation = value; }
        }

        #endregion

        #region Methods

        /// <summary>
        /// Creates an exact copy of this GeographicText object.
        /// </summary>
        /// <returns>Clone of this object</returns>
        public override object Clone()
        {
            // Rotation is not a constructor parameter, so it is copied separately here. The
            // position is copied through the Point base constructor.
            return new GeographicText(this, this.Text) { Rotation = this.Rotation };
        }

        #endregion
    }
}

using System.Collections.Generic;

using Mivolor.Controls.Geometries;
using Mivolor.Controls.Utils;
using Mivolor.Controls.Vector;

namespace Mivolor.Controls
{
    /// <summary>
    /// A spatial object with related attributes.
    /// </summary>
    public class Feature
    {
        /// <summary>
        /// Geometry
        /// </summary>
        private Geometry _geometry;

        /// <summary>
        /// List of feature pens.
        /// </summary>
        private List<System.Drawing.Pen> _pens;


        /// <summary>
        /// List of feature brushes.
        /// </summary>
        private List<System.Drawing.Brush> _brushes;

        /// <summary>
        /// List of feature advanced pens.
        /// </summary>
        private List<System.Windows.Media.Pen> _advancedPens;

        /// <summary>
        /// List of feature advanced brushes.
        /// </summary>
        private List<System.Windows.Media.Brush> _advancedBrushes;

        /// <summary>
        /// List of feature symbols.
        /// </summary>
        private List<Symbol> _symbols;

        /// <summary>
        /// TextStyle
        /// </summary>
        private TextStyle _textStyle;

        /// <summary>
        /// Attributes
        /// </summary>
        private Attributes _attributes;

        /// <summary>
        /// Ctors new instance of model Feature.
        /// </summary>
        /// <param name="geometry"></param>
        public Feature(Geometry geometry)
        {
            _geometry = geometry;
            // With this constructor, pens, brushes, symbols, text style and both advanced lists
            // stay null; only Attributes is created.
            _attributes = new Attributes();
        }

        /// <summary>
        /// Ctors new instance of model Feature.
        /// </summary>
        /// <param name="geometry"></param>
        /// <param name="vectorFileReader"></param>
        public Feature(Geometry geometry, VectorFileReader vectorFileReader)
        {
            _geometry = geometry;
            // Attributes are read through the reader for this geometry.
            _attributes = new Attributes(vectorFileReader, _geometry);
        }

        /// <summary>
        /// Ctors new instance of model Feature.
        /// </summary>
        /// <param name="geometry"></param>
        /// <param name="pens"></param>
        /// <param name="brushes"></param>
        /// <param name="symbols"></param>
        /// <param name="textStyle"></param>
        public Feature(Geometry geometry, List<System.Drawing.Pen> pens, List<System.Drawing.Brush> brushes,
            List<Symbol> symbols, TextStyle textStyle)
        {
            _geometry = geometry;
            _pens = pens;
            // Each System.Drawing pen is converted to a WPF pen. Pens that ConvertPen returns null
            // for are dropped, so AdvancedPens can be shorter than Pens and indices need not line
            // up.
            _advancedPens = new List<System.Windows.Media.Pen>();
            // pens and brushes must not be null here; unlike the overload taking a
            // VectorFileReader, they are enumerated without a check.
            foreach (System.Drawing.Pen pen in pens)
            {
                System.Windows.Media.Pen p = DrawingUtils.ConvertPen(pen);

                if (p != null)
                {
                    _advancedPens.Add(p);
                }
            }

            _brushes = brushes;
            _advancedBrushes = new List<System.Windows.Media.Brush>();

            foreach (System.Drawing.Brush brush in brushes)
            {
                System.Windows.Media.Brush b = DrawingUtils.ConvertBrush(brush);
                if (b != null)
                {
                    _advancedBrushes.Add(b);
                }
            }

            _symbols = symbols;
            _textStyle = textStyle;

            _attributes = new Attributes();
        }
        
        /// <summary>
        /// Ctors new instance of model Feature.
        /// </summary>
        /// <param name="geometry"></param>
        /// <param name="pens"></param>
        /// <param name="brushes"></param>
        /// <param name="symbols"></param>
        /// <param name="textStyle"></param>
        /// <param name="vectorFileReader"></param>
        public Feature(Geometry geometry, List<System.Drawing.Pen> pens, List<System.Drawing.Brush> brushes,
            List<Symbol> symbols, TextStyle textStyle, VectorFileReader vectorFileReader)
        {
            _geometry = geometry;
            _pens = pens;
            _advancedPens = new List<System.Windows.Media.Pen>();

            // Null lists are accepted here: Pens stays null and AdvancedPens is an empty list.
            if (_pens != null)
            {
                foreach (System.Drawing.Pen pen in pens)
                {
                    System.Windows.Media.Pen p = DrawingUtils.ConvertPen(pen);

                    if (p != null)
                    {
                        _advancedPens.Add(p);
                    }
                }
            }

            _brushes = brushes;
            _advancedBrushes = new List<System.Windows.Media.Brush>();

            if (_brushes != null)
            {
                foreach (System.Drawing.Brush brush in brushes)
                {
                    System.Windows.Media.Brush b = DrawingUtils.ConvertBrush(brush);
                    if (b != null)
                    {
                        _advancedBrushes.Add(b);
                    }
                }
            }
            _symbols = symbols;
            _textStyle = textStyle;

            _attributes = new Attributes(vectorFileReader, _geometry);
        }

        /// <summary>
        /// Gets or sets geometry.
        /// </summary>
        public Geometry Geometry
        {
            get 
            {
                return _geometry;
            }
            set 
            {
                // Attributes are not rebuilt, so they still describe the geometry given to the
                // constructor.
                _geometry = value;
            }
        }

        /// <summary>
        /// Gets or sets feature pens.
        /// </summary>
        public List<System.Drawing.Pen> Pens
        {
            get 
            {
                // Returns the stored list itself. Items added through it are not converted; assign
                // the property again to refresh AdvancedPens.
                return _pens;
            }
            set 
            {
                _pens = value;

                // Only a non-null list rebuilds AdvancedPens. The existing list object is cleared
                // and refilled, so callers holding AdvancedPens see the new contents.
                if (_pens != null)
                {
                    if (_advancedPens == null)
                    {
                        _advancedPens = new List<System.Windows.Media.Pen>();
                    }
                    _advancedPens.Clear();
                    foreach (System.Drawing.Pen pen in _pens)
                    {
                        System.Windows.Media.Pen p = DrawingUtils.ConvertPen(pen);

                        if (p != null)
                        {
                            _advancedPens.Add(p);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Gets feature advanced pens.
        /// </summary>
        public List<System.Windows.Media.Pen> AdvancedPens
        {
            get
            {
                return _advancedPens;
            }
        }

        /// <summary>
        /// Gets or sets feature brushes.
        /// </summary>
        public List<System.Drawing.Brush> Brushes
        {
            get
            {
                return _brushes;
            }
            set
            {
                _brushes = value;

                // Same rule as Pens: only a non-null list rebuilds AdvancedBrushes, in place,
                // dropping brushes that ConvertBrush returns null for.
                if (_brushes != null)
                {
                    if (_advancedBrushes == null)
                    {
                        _advancedBrushes = new List<System.Windows.Media.Brush>();
                    }
                    _advancedBrushes.Clear();
                    foreach (System.Drawing.Brush brush in _brushes)
                    {
                        System.Windows.Media.Brush b = DrawingUtils.ConvertBrush(brush);

                        if (b != null)
                        {
                            _advancedBrushes.Add(b);
                        }
                    }
                }                
            }
        }

        /// <summary>
        /// Gets feature advanced brushes.
        /// </summary>
        public List<System.Windows.Media.Brush> AdvancedBrushes
        {
            get
            {
                return _advancedBrushes;
            }
        }

        /// <summary>
        ///  Gets or sets feature symbols.
        /// </summary>
        public List<Symbol> Symbols
        {
            get 
            {
                return _symbols;
            }
            set 
            {
                _symbols = value;
            }
        }

        /// <summary>
        /// Gets or sets feature TextStyle.
        /// </summary>
        public TextStyle TextStyle
        {
            get
            {
                return _textStyle;
            }
            set
            {               
                _textStyle = value;
            }
        }

        /// <summary>
        /// Gets feature attributes.
        /// </summary>
        public Attributes Attributes
        {
            // Every constructor creates Attributes, and there is no setter, so this is never null.
            get 
            {
                return _attributes;
            }
        }

        /// <summary>
        /// Checks has geometry a point within bounds of feature geometry.
        /// </summary>
        /// <param name="mapMode"></param>
        /// <param name="x"></param>
        /// <param name="y"></param>
        /// <returns></returns>
        public bool ConstainsPoint(MapMode mapMode, double x, double y)
        {
            return GeometryUtils.Intersects(_geometry, x, y, mapMode);
        }

        /// <summary>
        /// Gets feature bounds.
        /// </summary>
        public Bounds Bounds
        {
            get
            {
                // Throws NullReferenceException when Geometry is null.
                return _geometry.Bounds;
            }
            
        }
    }
}

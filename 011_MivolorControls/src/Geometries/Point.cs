using System;
using System.Collections.Generic;
using Mivolor.Controls.Projections;

namespace Mivolor.Controls.Geometries
{
    /// <summary>
    /// Defines a point feature. Feature is defined by its coordinates in x and y
    /// </summary>
    public class Point : Geometry
    {

        #region Fields

        private double _x;
        private double _y;
        /// <summary>
        /// -9999 marks an unset oblique coordinate; the two-argument constructor leaves it in
        /// place.
        /// </summary>
        private int _obliqueX = -9999;
        private int _obliqueY = -9999;

        #endregion

        #region Constructor

        /// <summary>
        /// Creates a new instance of Point with double values for x and y. World coordinates are saved for
        /// calculation stability.
        /// </summary>
        /// <param name="x">Double value</param>
        /// <param name="y">Double value</param>
        /// <param name="obliqueX">Oblique image x coordinate</param>
        /// <param name="obliqueY">Oblique image y coordinate</param>
        public Point(double x, double y, int obliqueX, int obliqueY)
        {
            _x = x;
            _y = y;
            _obliqueX = obliqueX;
            _obliqueY = obliqueY;
            UpdateBounds();
        }
    
        /// <summary>
        /// Creates a new instance of Point with double values for x and y. World coordinates are saved for
        /// calculation stability.
        /// </summary>
        /// <param name="x">Double value</param>
        /// <param name="y">Double value</param>
        public Point(double x, double y)
        {
            _x = x;
            _y = y;
            UpdateBounds();
        }

        /// <summary>
        /// Creates a new instance of Point with a Point value for x and y. World coordinates are saved 
        /// for calculation stability.
        /// </summary>
        /// <param name="other">Point</param>
        public Point(Point other)
        {
            _x = other._x;
            _y = other._y;
            _obliqueX = other._obliqueX;
            _obliqueY = other._obliqueY;
            UpdateBounds();
        }

        /// <summary>
        /// Creates a new instance of Point.
        /// </summary>
        public Point()
            : this(0, 0)
        {
            _x = 0;
            _y = 0;
            _obliqueX = -9999;
            _obliqueY = -9999;
            UpdateBounds();
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Gets or sets x value 
        /// </summary>
        public double X
        {
            get { return _x; }
            set
            {
                _x = value;
                UpdateBounds();
            }
        }

        /// <summary>
        /// Gets or sets y value
        /// </summary>
        public double Y
        {
            get { return _y; }
            set
            {
                _y = value;
                UpdateBounds();
            }
        }

        /// <summary>
        /// Represent the World coordianates as XY object
        /// </summary>
        public XY XY
        {
            get { return new XY(_x, _y); }
        }

        /// <summary>
        /// Gets or sets the ObliqueX coordinate 
        /// </summary>
        public int ObliqueX
        {
            get { return _obliqueX; }
            set { _obliqueX = value; }
        }

        /// <summary>
        /// Gets or sets the ObliqueY coordinate
        /// </summary>
        public int ObliqueY
        {
            get { return _obliqueY; }
            set { _obliqueY = value; }
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Returns true, if the object is empty
        /// </summary>
        /// <returns></returns>
        public override bool IsEmpty()
        {
            // A point always has a coordinate, so it is never empty.
            return false;
        }

        /// <summary>
        /// Returns true, if the bounds are partially inside the point.
        /// </summary>
        /// <param name="bounds">Bounds to be checked.</param>
        /// <returns>True, if the bounds are partially inside the point.</returns>
        public override bool IsPartiallyInside(Bounds bounds)
        {
            // Partial and complete containment use the same test, because a single coordinate is
            // either inside or outside.
            return bounds.Intersects(_x, _y);
        }

        /// <summary>
        /// Returns true, if the bounds are completele inside the point.
        /// </summary>
        /// <param name="bounds">Bounds to be checked.</param>
        /// <returns>True, if the bounds are completely inside the point.</returns>
        public override bool IsCompletelyInside(Bounds bounds)
        {
            return bounds.Intersects(_x, _y);
        }

        /// <summary>
        /// Updates the bounds of the point.
        /// </summary>
        public override void UpdateBounds()
        {
        }      


        /// <summary>
        /// Returns the point as an array of point items.
        /// </summary>
        /// <returns></returns>
        public override List<XY> AsPoints()
        {
            var result = new List<XY>
            {
                new XY(X, Y)
            };
            return result;
        }
        
        /// <summary>
        /// Takes one entry at startIndex and returns the next index, so compound geometries can
        /// walk one shared list. Past the end, the point is left unchanged and startIndex is
        /// returned. Values are rounded to the nearest integer with ties to even: 12.5 gives 12 and
        /// 13.5 gives 14.
        /// </summary>
        public override int SaveObliqueCoordinates(List<XY> obliqueCoordinates, int startIndex)
        {
            if (startIndex >= obliqueCoordinates.Count)
            {
                return startIndex;
            }
            _obliqueX = Convert.ToInt32(obliqueCoordinates[startIndex].X);
            _obliqueY = Convert.ToInt32(obliqueCoordinates[startIndex].Y);
            return startIndex + 1;
        }
        
        /// <summary>
        /// Returns a projected copy and leaves this point unchanged. Oblique coordinates carry over
        /// without conversion. If projection fails, the copy keeps the original X and Y.
        /// </summary>
        public override Geometry Project(ProjectionConverter prjConverter)
        {
            Point result = new Point(X, Y);
            result.ProjectAnUpdate(prjConverter);
            result.ObliqueX = ObliqueX;
            result.ObliqueY = ObliqueY;
            return result;
        }

        public override bool ProjectAnUpdate(ProjectionConverter prjConverter)
        {
            double[] xy = new double[] { X, Y };
            xy = prjConverter.convert(xy);
            // An infinite or NaN result is rejected: the point keeps its coordinates and false is
            // returned.
            if (double.IsInfinity(xy[0]) || double.IsInfinity(xy[1]) || double.IsNaN(xy[0]) || double.IsNaN(xy[1]))
            {
                return false;
            }
            _x = xy[0];
            _y = xy[1];
            UpdateBounds();
            return true;
        }

        public override void TransformToDiscreteImage(DiscreteImageInfo discreteImageInfo, bool precise)
        {
            // X and Y are passed as spherical Mercator coordinates.
            discreteImageInfo.TransformPointToDiscreteImage(this, ProjectionOsr.SphericalMercator.Name, precise);
        }

        /// <summary>
        /// Only exact X and Y values are compared. FID and oblique coordinates do not affect
        /// equality.
        /// </summary>
        public bool Equals(Geometry other)
        {
            Point point = other as Point;
            return point != null && point.X == _x && point.Y == _y;
        }

        #endregion

        #region ILegacyGeometry Members
        
        /// <summary>
        /// Returns a copy of the point as its centroid
        /// </summary>
        public override Point Centroid
        {
            get
            {
                // A new instance on every read, including oblique coordinates, so changing it does
                // not move this point.
                return new Mivolor.Controls.Geometries.Point(_x, _y, _obliqueX, _obliqueY);
            }
        }
        #endregion
      
        #region IGeometry members

        public override void UpdateCentroid(bool calculateWorldCentroid, bool calculateObliqueCentroid)
        {
        }

        public override Bounds Bounds
        {
            // A point's bounds form a zero-size box at its own coordinate.
            get { return new Bounds(X, Y, X, Y); }
        }

        #endregion
    }
}

/*
 * A single-coordinate geometry with an FID and an optional integer oblique position. Each
 * constructor, and every change to X or Y, rebuilds the zero-size bounds, so Bounds stays in step
 * with the coordinates. Projection either updates the point in place or produces a projected copy.
 * DotSpatial is used only for the hit test in ContainsPoint.
 */
using System;
using System.Collections.Generic;
using DotSpatial.Topology;
using Fentafen.Mivolor.Geometries;
using Fentafen.Mivolor.Projections;
using System.Drawing;
using Fentafen.Mivolor.Controls;
using Fentafen.Mivolor.Controls.Utils;

namespace Fentafen.Mivolor.Geometries {
    public class Point: Geometry {
        #region Members
        double _x;
        double _y;
        /// <summary>
        /// Both start at -9999 until SaveObliqueCoordinates or the setters assign them.
        /// </summary>
        int _obliqueX = -9999;
        int _obliqueY = -9999;
        #endregion Members

        #region Constructors
        public Point(double x, double y, int id) {
            InternalFID = id;
            _x = x;
            _y = y;
            UpdateBounds();
        }
        /// <summary>
        /// Leaves the FID at the field default of 0.
        /// </summary>
        public Point(double x, double y) {
            _x = x;
            _y = y;
            UpdateBounds();
        }

        /// <summary>
        /// Copies coordinates and oblique values but not the FID, which stays 0; Clone keeps the
        /// FID.
        /// </summary>
        public Point(Point other) {
            _x = other._x;
            _y = other._y;
            _obliqueX = other._obliqueX;
            _obliqueY = other._obliqueY;
            UpdateBounds();
        }
        #endregion Constructors

        #region Methods
        /// <summary>
        /// Chains to the id constructor, so a default point has FID -1 at (0,0).
        /// </summary>
        public Point()
            : this(0, 0, -1) {
            _x = 0;
            _y = 0;
            _obliqueX = -9999;
            _obliqueY = -9999;
            UpdateBounds();
        }
        #endregion Methods
        #region Properties
        public double X {
            get { return _x; }
            set { _x = value; UpdateBounds(); }
        }
        public double Y {
            get { return _y; }
            set { _y = value; UpdateBounds(); }
        }
        public XY XY {
            get {
                return new XY(_x, _y);
            }
        }
        public int ObliqueX {
            get { return _obliqueX; }
            set { _obliqueX = value; }
        }
        public int ObliqueY {
            get { return _obliqueY; }
            set { _obliqueY = value; }
        }
        #endregion Properties

        #region Overrides
        #region Interface Methods
        public override void setFID(int fid) {
            InternalFID = fid;
        }
        public override bool IsEmpty() {
            return false;
        }
        public override int Dimension {
            get { return 0; }
        }
        /// <summary>
        /// A point is either inside or outside, so partial and complete containment use the same
        /// test.
        /// </summary>
        public override bool IsPartiallyInside(Bounds bounds) {
            return bounds.Intersects(_x, _y);
        }
        public override bool IsCompletelyInside(Bounds bounds) {
            return bounds.Intersects(_x, _y);
        }
        /// <summary>
        /// Builds a DotSpatial point through GeometryUtils, which also takes the map, and tests
        /// whether it intersects the given coordinate.
        /// </summary>
        public override bool ContainsPoint(Map map, double x, double y) {
            GeometryFactory factory = new GeometryFactory();
            DotSpatial.Topology.Geometry dsPoint = GeometryUtils.ToDSPoint(this, map, factory);
            return GeometryUtils.intersects(new DotSpatial.Topology.Point(x, y), dsPoint);
        }
        public override void UpdateBounds() {
            InternalBounds = new Bounds(_x, _y, _x, _y);
        }
        public override List<XY> AsPoints() {
            return new List<XY> { new XY(_x, _y) };
        }
        /// <summary>
        /// Consumes the entry at startIndex and returns the next index, so callers can walk one
        /// shared list across several geometries. An index past the end changes nothing and returns
        /// startIndex. Convert.ToInt32 rounds to the nearest integer, ties to even, so 2.5 becomes
        /// 2 and 3.5 becomes 4.
        /// </summary>
        public override int SaveObliqueCoordinates(List<XY> obliqueCoordinates, int startIndex) {
            if (startIndex >= obliqueCoordinates.Count) {
                // Oblique function can't be performed for any reason
                return startIndex;
            }
            _obliqueX = Convert.ToInt32(obliqueCoordinates[startIndex].X);
            _obliqueY = Convert.ToInt32(obliqueCoordinates[startIndex].Y);
            return startIndex + 1;
        }
        /// <summary>
        /// The copy keeps the FID and oblique values; if the converter gives a non-finite result,
        /// the copy keeps the source coordinates.
        /// </summary>
        public override IGeometry Project(ProjectionConverter prjConverter) {
            Point p = new Point(_x, _y, FID);
            p.ProjectAnUpdate(prjConverter);
            p.ObliqueX = _obliqueX;
            p.ObliqueY = _obliqueY;
            return p;
        }
        /// <summary>
        /// The coordinates and bounds are replaced only when both converted values are finite;
        /// otherwise the point is left unchanged and false is returned.
        /// </summary>
        public override bool ProjectAnUpdate(ProjectionConverter prjConverter) {
            double[] values = new double[] { _x, _y };
            values = prjConverter.convert(values);
            if (Double.IsInfinity(values[0]) || Double.IsInfinity(values[1]) ||
                Double.IsNaN(values[0]) || Double.IsNaN(values[1])) {
                return false;
            }
            _x = values[0];
            _y = values[1];
            UpdateBounds();
            return true;
        }
        public override void TransformToDiscreteImage(DiscreteImageInfo discreteImageInfo, bool precise) {
            // Always passes the spherical Mercator projection name to the image transform.
            discreteImageInfo.TransformPointToDiscreteImage(this, Projection.SphericalMercator.Name, precise);
        }
        #endregion Interface Methods
        #endregion Overrides

        #region IEquatable<Geometry> Members
        /// <summary>
        /// Equal only to another Point with exactly the same X and Y; FID and oblique values are
        /// ignored.
        /// </summary>
        public override bool Equals(Geometry other) {
            if (other == null) {
                return false;
            }
            if (!(other is Point)) {
                return false;
            }
            return ((Point)other).X == _x && ((Point)other).Y == _y;
        }
        #endregion IEquatable<Geometry> Members
        #region ICloneable Members
        /// <summary>
        /// Unlike the copy constructor, this keeps the FID.
        /// </summary>
        public override object Clone() {
            return new Point(this.X, this.Y, this.FID) { ObliqueX = this.ObliqueX, ObliqueY = this.ObliqueY };
        }
        #endregion
    }
}

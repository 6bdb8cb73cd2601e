/*
 * Represents a polygon as one exterior ring plus a list of interior rings, and keeps a cached
 * bounding box and a vertex-average centroid in step with them. Both cached values come only from
 * the exterior ring. Constructors, the ExteriorRing setter and ProjectAnUpdate refresh both, the
 * InteriorRings setter refreshes only the centroid, and SaveObliqueCoordinates and
 * TransformToDiscreteImage refresh only the centroid's oblique half. Bounds checks use the cached
 * box as a quick reject before delegating to the exterior ring. Ring-wise operations walk the
 * exterior ring first and then each interior ring in list order.
 */
using System;
using System.Collections.Generic;
namespace Mivolor.Controls.Geometries
{
    public class Polygon : Geometry
    {		
        private LinearRing _exteriorRing;
        private List<LinearRing> _interiorRings;
        /// <summary>
        /// Box around the exterior ring's vertices only, or null when that ring has no vertices;
        /// UpdateBounds is the only method here that sets it.
        /// </summary>
        protected Bounds InternalBounds;

        /// <summary>
        /// Placeholder centroid; UpdateCentroid puts an identical point back whenever the exterior
        /// ring is empty.
        /// </summary>
        private Point _centroid = new Point(0, 0, -9999, -9999);	

        /// <summary>
        /// Bounds are computed before the centroid; every other constructor chains here, with -1 as
        /// the id when none is given and an empty interior list when none is passed.
        /// </summary>
        public Polygon(LinearRing exteriorRing, List<LinearRing> interiorRings, int id)
        {
            FID = id;
            _exteriorRing = exteriorRing;
            _interiorRings = interiorRings;
            UpdateBounds();
            UpdateCentroid(true, true);
        }

        public Polygon(LinearRing exteriorRing, List<LinearRing> interiorRings)
            : this(exteriorRing, interiorRings, -1)
        { }

        public Polygon(LinearRing exteriorRing)
            : this(exteriorRing, new List<LinearRing>(), -1)
        { }

        public Polygon()
            : this(new LinearRing(), new List<LinearRing>(), -1)
        { }

        public Polygon(LinearRing linearRing, int id)
            : this(linearRing, new List<LinearRing>(), id)
        { }


        #region Properties & Functions

        public LinearRing ExteriorRing
        {
            get
            {
                return this._exteriorRing;
            }
            set
            {
                // A new exterior ring changes both derived values, so both are recomputed.
                this._exteriorRing = value;
                this.UpdateBounds();
                this.UpdateCentroid(true, true);
            }
        }

        public List<LinearRing> InteriorRings
        {
            get
            {
                return this._interiorRings;
            }
            set
            {
                // Bounds depend only on the exterior ring, so only the centroid is refreshed here.
                this._interiorRings = value;
                this.UpdateCentroid(true, true);
            }
        }

        /// <summary>
        /// Throws ArgumentOutOfRangeException for N outside 0..NumInteriorRing-1.
        /// </summary>
        public LinearRing InteriorRing(int N)
        {
            return this._interiorRings[N];
        }

        public int NumInteriorRing
        {
            get
            {
                return this._interiorRings.Count;
            }
        }

        public double Area
        {
            get
            {
                double r = 0;

                //Exterior ring adds, interior subtract rings
                r += this._exteriorRing.Area;
                // Holes are recognised by winding order: a ring wound opposite to the exterior is
                // subtracted and one wound the same way is added, e.g. exterior 100 with an
                // opposite-wound ring of 20 gives 80.
                bool extRingIsCCW = this._exteriorRing.IsCCW();
                for (int i = 0; i < this._interiorRings.Count; i++)
                {
                    if (this._interiorRings[i].IsCCW() != extRingIsCCW)
                    {
                        r -= this._interiorRings[i].Area;
                    }
                    else
                    {
                        r += this._interiorRings[i].Area;
                    }
                }
                return r;
            }
        }

        public double MercatorArea
        {
            get
            {
                double r = 0.0;

                //Exterior ring adds, interior subtract rings
                r += this._exteriorRing.MercatorArea;
                // Same winding rule as Area, applied to each ring's MercatorArea.
                bool extRingIsCCW = this._exteriorRing.IsCCW();
                for (int i = 0; i < this._interiorRings.Count; i++)
                {
                    if (this._interiorRings[i].IsCCW() != extRingIsCCW)
                    {
                        r -= this._interiorRings[i].MercatorArea;
                    }
                    else
                    {
                        r += this._interiorRings[i].MercatorArea;
                    }
                }
                return r;
            }
        }

        public override bool IsEmpty()
        {
            return ExteriorRing == null || ExteriorRing.Vertices.Count == 0;
        }

        public override void UpdateBounds()
        {
            this.InternalBounds = null;
            if (this._exteriorRing.Vertices == null || this._exteriorRing.Vertices.Count == 0)
            {
                return;
            }
            this.InternalBounds = new Bounds(this._exteriorRing.Vertices[0].X, this._exteriorRing.Vertices[0].Y);
            for (int i = 1; i < this._exteriorRing.Vertices.Count; i++)
            {
                this.InternalBounds.Expand(this._exteriorRing.Vertices[i].X, this._exteriorRing.Vertices[i].Y);
            }
        }

        public override bool IsPartiallyInside(Bounds bounds)
        {
            // A null box skips the quick reject and leaves the decision to the exterior ring;
            // interior rings are not consulted.
            if (this.InternalBounds != null && !this.InternalBounds.Intersects(bounds))
            {
                return false;
            }
            return this._exteriorRing.IsPartiallyInside(bounds);
        }

        public override bool IsCompletelyInside(Bounds bounds)
        {
            // Boxes that do not even intersect cannot contain one another, so false is returned
            // early.
            if (this.InternalBounds != null && !this.InternalBounds.Intersects(bounds))
            {
                return false;
            }
            return this._exteriorRing.IsCompletelyInside(bounds);
        }

        /// <summary>
        /// Points are concatenated ring by ring with no separator, so ring boundaries are not
        /// recoverable from the result.
        /// </summary>
        public override List<XY> AsPoints()
        {
            List<XY> r = new List<XY>();
            r.AddRange(_exteriorRing.AsPoints());
            for (int i = 0; i < _interiorRings.Count; i++)
            {
                r.AddRange(_interiorRings[i].AsPoints());
            }
            return r;
        }

        /// <summary>
        /// Each ring writes from the index the previous ring returned, so the returned value is the
        /// next free index after the whole polygon.
        /// </summary>
        public override int SaveObliqueCoordinates(List<XY> obliqueCoordinates, int startIndex)
        {
            int r = startIndex;
            r = _exteriorRing.SaveObliqueCoordinates(obliqueCoordinates, r);
            for (int i = 0; i < _interiorRings.Count; i++)
            {
                r = _interiorRings[i].SaveObliqueCoordinates(obliqueCoordinates, r);
            }
            // Only the oblique half of the centroid is refreshed, since world coordinates are
            // unchanged by this step.
            this.UpdateCentroid(false, true);
            return r;
        }

        public override Geometry Project(Projections.ProjectionConverter prjConverter)
        {
            if (_exteriorRing == null)
            {
                throw (new Exception("Polygon has no exterior ring"));
            }
            // FID is carried over; the new polygon's own constructor computes its bounds and
            // centroid from the projected exterior ring.
            Polygon prjPolygon = new Polygon((LinearRing)_exteriorRing.Project(prjConverter), FID);
            if (_interiorRings != null)
            {
                List<LinearRing> prjInteriorRings = new List<LinearRing>();
                for (int i = 0; i < _interiorRings.Count; i++)
                {
                    prjInteriorRings.Add((LinearRing)_interiorRings[i].Project(prjConverter));
                }
                // Going through the setter recomputes the copy's centroid; this is skipped when
                // the source list is null.
                prjPolygon.InteriorRings = prjInteriorRings;
            }
            return prjPolygon;
        }

        public override bool ProjectAnUpdate(Projections.ProjectionConverter prjConverter)
        {
            if (_exteriorRing == null)
            {
                throw (new Exception("Polygon has no exterior ring"));
            }

            // Interior rings are converted before the exterior ring, and the method returns false
            // at the first ring that reports failure.
            if (_interiorRings != null)
            {
                for (int i = 0; i < _interiorRings.Count; i++)
                {
                    if (!_interiorRings[i].ProjectAnUpdate(prjConverter))
                    {
                        return false;
                    }
                }
            }

            if (!_exteriorRing.ProjectAnUpdate(prjConverter))
            {
                return false;
            }

            // Reached only when every ring converted, so the cached values match the new
            // coordinates.
            this.UpdateBounds();
            this.UpdateCentroid(true, true);
            return true;
        }

        public override void TransformToDiscreteImage(DiscreteImageInfo discreteImageInfo, bool precise)
        {
            if (_exteriorRing != null)
            {
                _exteriorRing.TransformToDiscreteImage(discreteImageInfo, precise);
            }

            if (_interiorRings != null)
            {
                for (int i = 0; i < _interiorRings.Count; i++)
                {
                    _interiorRings[i].TransformToDiscreteImage(discreteImageInfo, precise);
                }
            }
            // Only oblique (image) coordinates change here, so only the oblique centroid is
            // refreshed.
            this.UpdateCentroid(false, true);
        }

        public override Point Centroid
        {
            get
            {
                return this._centroid;
            }
        }

        /// <summary>
        /// The centroid is the vertex average of the exterior ring, not the area centroid; e.g.
        /// vertices (0,0),(4,0),(4,2),(0,2) give (2,1). The closing vertex that repeats the first
        /// is not counted twice. The oblique values are rounded to int.
        /// </summary>
        public override void UpdateCentroid(bool calculateWorldCentroid, bool calculateObliqueCentroid)
        {
            if (this._exteriorRing.IsEmpty())
            {
                this._centroid = new Point(0, 0, -9999, -9999);
                return;
            }
            double x = 0;
            double y = 0;
            double obliqueX = 0;
            double obliqueY = 0;
            List<Point> vertices = this._exteriorRing.Vertices;
            int count = vertices.Count;
            if (count > 1 && vertices[count - 1].X == vertices[0].X && vertices[count - 1].Y == vertices[0].Y) count--;

            // Either flag can be false, and the matching half of the centroid keeps its previous
            // values.
            for (int i = 0; i < count; i++)
            {
                if (calculateWorldCentroid)
                {
                    x += this._exteriorRing.Vertices[i].X;
                    y += this._exteriorRing.Vertices[i].Y;
                }
                if (calculateObliqueCentroid)
                {
                    obliqueX += this._exteriorRing.Vertices[i].ObliqueX;
                    obliqueY += this._exteriorRing.Vertices[i].ObliqueY;
                }
            }
            if (calculateWorldCentroid)
            {
                this._centroid.X = x / count;
                this._centroid.Y = y / count;
            }
            if (calculateObliqueCentroid)
            {
                // Convert.ToInt32 rounds halves to the even integer, e.g. 2.5 gives 2 and 3.5
                // gives 4.
                this._centroid.ObliqueX = Convert.ToInt32(obliqueX / count);
                this._centroid.ObliqueY = Convert.ToInt32(obliqueY / count);
            }
        }


        /// <summary>
        /// Returns the index of the end vertex of the first edge that GeometryUtils.Intersects
        /// reports as hit by (x, y), with the closing edge from the last vertex back to vertex 0
        /// counted as index Count. For a 4-vertex square, a hit on edge 2-3 returns 3, and a hit on
        /// edge 3-0 returns 4. Returns -1 for fewer than two vertices or when no edge is hit.
        /// </summary>
        internal int FindLastIndexOfLineSegment(MapMode mapMode, double x, double y)
        {
            int r = -1;
            if (ExteriorRing.Vertices.Count > 1)
            {
                if (ExteriorRing.Vertices.Count == 2)
                {
                    // With exactly two vertices, 1 is returned without testing the point.
                    r = 1;									// can only be one bond
                }
                else
                {
                    // One list is cleared and refilled with the two endpoints of each edge in
                    // turn.
                    List<Point> points = new List<Point>();
                    for (int i = 0; i < ExteriorRing.Vertices.Count; i++)
                    {
                        points.Clear();
                        points.Add(ExteriorRing.Vertices[i]);
                        if (i != ExteriorRing.Vertices.Count - 1)
                        {
                            points.Add(ExteriorRing.Vertices[i + 1]);
                        }
                        else
                        {
                            points.Add(ExteriorRing.Vertices[0]);
                        }
                        LineString line = new LineString(points);
                        if (Utils.GeometryUtils.Intersects(line, x, y, mapMode))
                        {
                            r = i + 1;
                            break;
                        }
                    }
                }
            }
            return r;
        }

        /// <summary>
        /// May be null; see UpdateBounds.
        /// </summary>
        public override Bounds Bounds
        {
            get { return InternalBounds; }
        }
		#endregion
    }
}

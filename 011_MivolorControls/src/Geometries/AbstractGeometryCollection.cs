/*
 * Treats a typed list of geometries as one Geometry. Its bounds are the union of the members'
 * bounds and its centroid is the plain mean of their centroids. Spatial tests, point listing,
 * projection and coordinate transforms are passed to each member in list order. The constructor
 * computes bounds and centroid, and every operation that moves member coordinates recomputes the
 * centroid afterwards. Project builds a new collection and leaves this one unchanged, while
 * ProjectAnUpdate changes members in place.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;

using Mivolor.Controls.Projections;

namespace Mivolor.Controls.Geometries
{
    /// <summary>
    /// An AbstractGeometryColection is a container to store typed Geometries.
    /// </summary>
    public class AbstractGeometryCollection<G> : Geometry where G : Geometry
    {
        /// <summary>
        /// Instance attribute that holds the geometries.
        /// </summary>
        private ReadOnlyCollection<G> _geometries;
        /// <summary>
        /// Stays null when the collection is empty or no member has bounds; the inside tests then
        /// skip their quick rejection and ask each member.
        /// </summary>
        private Bounds _bounds;

        /// <summary>
        /// Creates a new AbstractGeometryCollection containing the list of Geometries.
        /// </summary>
        /// <param name="geometries"></param>
        public AbstractGeometryCollection(List<G> geometries) : this(geometries, -1) { }

        /// <summary>
        /// Holds the same values UpdateCentroid sets for an empty collection. For a non-empty
        /// collection UpdateCentroid writes into this same Point instance, so a reference obtained
        /// from Centroid sees later updates.
        /// </summary>
        private Point _centroid = new Point(0, 0, -9999, -9999);

        /// <summary>
        /// Creates a new AbstractGeometryCollection containing the list of Geometries and an identifier.
        /// </summary>
        /// <param name="geometries"></param>
        /// <param name="id"></param>
        public AbstractGeometryCollection(List<G> geometries, int id)
        {
            // AsReadOnly wraps the caller's list rather than copying it, so later changes to that
            // list show through Collection. A null list throws here.
            _geometries = geometries.AsReadOnly();
            this.FID = id;
            UpdateBounds();
            UpdateCentroid(true, true);
        }

        public ReadOnlyCollection<G> Collection
        {
            get
            {
                return _geometries;
            }
        }

        public override void UpdateBounds()
        {
            // Each member refreshes its own bounds first. The first member with bounds seeds a new
            // Bounds, and later members only expand it. Members whose bounds are null are ignored.
            _bounds = null;
            if (_geometries == null || _geometries.Count == 0) return;
            foreach (G geom in _geometries)
            {
                geom.UpdateBounds();
                if (geom.Bounds != null)
                {
                    if (_bounds == null) _bounds = new Bounds(geom.Bounds);
                    else _bounds.Expand(geom.Bounds);
                }
            }
        }

        public override bool IsPartiallyInside(Bounds bounds)
        {
            // Rejects early when the union box misses the query box; otherwise true as soon as any
            // member overlaps. An empty collection returns false.
            if (_bounds != null && !_bounds.Intersects(bounds)) return false;
            foreach (G geom in _geometries)
            {
                if (geom.IsPartiallyInside(bounds)) return true;
            }
            return false;
        }

        public override bool IsCompletelyInside(Bounds bounds)
        {
            // Every member must be fully inside. An empty collection has null bounds and no
            // members, so it returns true.
            if (_bounds != null && !_bounds.Intersects(bounds)) return false;
            foreach (G geom in _geometries)
            {
                if (!geom.IsCompletelyInside(bounds)) return false;
            }
            return true;
        }

        public override List<XY> AsPoints()
        {
            List<XY> points = new List<XY>();
            foreach (G geom in _geometries)
            {
                points.AddRange(geom.AsPoints());
            }
            return points;
        }

        /// <summary>
        /// Members write one after another, each starting at the index the previous one returned.
        /// The final index is handed back so an enclosing geometry can continue from it.
        /// </summary>
        public override int SaveObliqueCoordinates(List<XY> obliqueCoordinates, int startIndex)
        {
            int i = startIndex;
            foreach (G geom in _geometries)
            {
                i = geom.SaveObliqueCoordinates(obliqueCoordinates, i);
            }
            // Only oblique coordinates changed, so the world centroid is left as it was.
            UpdateCentroid(false, true);
            return i;
        }

        public override Geometry Project(ProjectionConverter prjConverter)
        {
            List<G> projectedGeoms = new List<G>();
            foreach (G geom in _geometries)
            {
                projectedGeoms.Add(geom.Project(prjConverter) as G);
            }
            // The new collection keeps this FID, and its constructor computes fresh bounds and
            // centroid.
            return new AbstractGeometryCollection<G>(projectedGeoms, this.FID);
        }

        public override bool ProjectAnUpdate(ProjectionConverter prjConverter)
        {
            foreach (G geom in _geometries)
            {
                // Stops at the first member that reports failure. Members before it have already
                // been updated, and bounds and centroid are not recomputed.
                if (!geom.ProjectAnUpdate(prjConverter)) return false;
            }

            UpdateBounds();
            UpdateCentroid(true, true);

            return true;
        }

        public override void TransformToDiscreteImage(DiscreteImageInfo discreteImageInfo, bool precise)
        {
            foreach (G geom in _geometries)
            {
                geom.TransformToDiscreteImage(discreteImageInfo, precise);
            }
            UpdateCentroid(false, true);
        }

        public override Bounds Bounds
        {
            get
            {
                return _bounds;
            }
        }

        public override bool IsEmpty()
        {
            // True when the list is null, empty, or every member reports empty.
            if (_geometries != null)
            {
                foreach (G g in _geometries)
                {
                    if (!g.IsEmpty()) return false;
                }
            }

            return true;
        }

        public override Point Centroid
        {
            get
            {
                return _centroid;
            }
        }

        /// <summary>
        /// Each member counts equally regardless of its size: centroids (0,0) and (4,2) give (2,1).
        /// Oblique sums are averaged and then rounded by Convert.ToInt32, which rounds halves to
        /// even, so 2.5 becomes 2. A false flag keeps the previous value for that half. The result
        /// depends on the members' centroids already being current.
        /// </summary>
        public override void UpdateCentroid(bool calculateWorldCentroid, bool calculateObliqueCentroid)
        {
            if (_geometries.Count == 0)
            {
                _centroid = new Point(0, 0, -9999, -9999);
                return;
            }

            double sumX = 0;
            double sumY = 0;
            double sumOX = 0;
            double sumOY = 0;
            Point point;

            foreach (G g in _geometries)
            {
                point = g.Centroid;
                if (calculateWorldCentroid)
                {
                    sumX += point.X;
                    sumY += point.Y;
                }
                if (calculateObliqueCentroid)
                {
                    sumOX += point.ObliqueX;
                    sumOY += point.ObliqueY;
                }
            }

            if (calculateWorldCentroid)
            {
                _centroid.X = sumX / _geometries.Count;
                _centroid.Y = sumY / _geometries.Count;
            }

            if (calculateObliqueCentroid)
            {
                _centroid.ObliqueX = Convert.ToInt32(sumOX / _geometries.Count);
                _centroid.ObliqueY = Convert.ToInt32(sumOY / _geometries.Count);
            }
        }

        /// <summary>
        /// Returns number of geometries of this geometry collection
        /// </summary>
        public int NumGeometries
        {
            get { return _geometries.Count; }
        }

        /// <summary>
        /// Returns N-th geometry of this geometry collection
        /// </summary>
        /// <param name="N">Index of geometry (zero based)</param>
        /// <returns></returns>
        public G Geometry(int N)
        {
            return _geometries[N];
        }

        public G this[int index] {
            get {
                return _geometries[index];
            }
        }

        /// <summary>
        /// Yields members lazily, in list order.
        /// </summary>
        public IEnumerable<G> GetEnumerator()
        {
            foreach (G geom in _geometries) yield return geom;
        }
    }
}

/*
 * Geometry is the abstract base for shapes that report bounds and a centroid, test containment
 * against a Bounds, and can be projected or transformed into oblique and discrete-image
 * coordinates. AbstractGeometryCollection<G> wraps a read-only list of child geometries and
 * implements each operation by delegating to every child in order. It then rebuilds its own state
 * from the children: the bounds are the union of child bounds, and the centroid is the average of
 * child centroids. The constructor computes both, and each operation that changes coordinates
 * refreshes only the centroid parts it affects.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using Mivolor.Controls.Projections;

namespace Mivolor.Controls.Geometries
{
    #region SimpleGeometries

    public abstract class Geometry
    {
        public int FID;

        #region Abstract Methods

        public abstract bool IsEmpty();

        public abstract bool IsPartiallyInside(Bounds bounds);

        public abstract bool IsCompletelyInside(Bounds bounds);

        public abstract void UpdateBounds();

        public abstract void UpdateCentroid(bool calculateWorldCentroid, bool calculateObliqueCentroid);

        #endregion

        #region Abstract Properties

        public abstract Bounds Bounds { get; }

        public abstract List<XY> AsPoints();

        #endregion

        #region Precise vs Fast Methods

        public abstract int SaveObliqueCoordinates(List<XY> obliqueCoordinates, int startIndex);

        public abstract Geometry Project(ProjectionConverter prjConverter);

        public abstract bool ProjectAnUpdate(ProjectionConverter prjConverter);

        public abstract void TransformToDiscreteImage(DiscreteImageInfo discreteImageInfo, bool precise);

        public abstract Point Centroid { get; }
        #endregion
    }


    public class AbstractGeometryCollection<G> : Geometry
        where G : Geometry
    {
        private ReadOnlyCollection<G> _geometries;
        private Bounds _bounds;
        /// <summary>
        /// Placeholder centroid; UpdateCentroid puts these same values back when the collection has
        /// no children.
        /// </summary>
        private Point _centroid = new Point(0, 0, -9999, -9999);

        /// <summary>
        /// Collections built without an id get FID -1.
        /// </summary>
        public AbstractGeometryCollection(List<G> geometries)
            : this(geometries, -1)
        {
        }

        public AbstractGeometryCollection(List<G> geometries, int id)
        {
            // AsReadOnly wraps the caller's list rather than copying it, so later changes to that
            // list show through Collection. A null list throws here.
            _geometries = geometries.AsReadOnly();
            FID = id;

            // Initialize unassigned attributes
            UpdateBounds();
            UpdateCentroid(true, true);
        }

        public ReadOnlyCollection<G> Collection
        {
            get { return _geometries; }
        }

        #region Auto or Manual Methods of the Geometry Class

        public override void UpdateBounds()
        {
            // Cleared first so Bounds stays null when there are no children or none of them has
            // bounds.
            _bounds = null;

            if (_geometries == null || _geometries.Count == 0)
                return;

            foreach (G geom in _geometries)
            {
                // Each child's bounds are refreshed before merging, so the union is built from
                // current child extents.
                geom.UpdateBounds();
                if(geom.Bounds!=null)
                {
                    // The first child with bounds seeds the result and later ones expand it. For
                    // example, child extents x 0..2 and x 5..9 give x 0..9.
                    if (_bounds == null)
                        _bounds = new Bounds(geom.Bounds);
                    else
                        _bounds.Expand(geom.Bounds);
                }
            }
        }

        /// <summary>
        /// An empty collection returns false, because no child can be partially inside.
        /// </summary>
        public override bool IsPartiallyInside(Bounds bounds)
        {
            // Try quick bounds-check
            if (_bounds != null && !_bounds.Intersects(bounds))
                return false;

            // Otherwise check components
            foreach (G geom in _geometries)
            {
                if (geom.IsPartiallyInside(bounds))
                    return true;
            }

            return false;
        }

        /// <summary>
        /// The quick check only rejects disjoint bounds. An empty collection passes the loop and
        /// returns true.
        /// </summary>
        public override bool IsCompletelyInside(Bounds bounds)
        {
            // Try quick bounds-check
            if (_bounds != null && !_bounds.Intersects(bounds))
                return false;

            // Otherwise check components
            foreach (G geom in _geometries)
            {
                if (!geom.IsCompletelyInside(bounds))
                    return false;
            }

            return true;
        }

        public override List<XY> AsPoints()
        {
            List<XY> points = new List<XY>();

            foreach (G geom in _geometries)
                points.AddRange(geom.AsPoints());

            return points;
        }

        #endregion

        #region How to treat a Feature

        /// <summary>
        /// Children write one after another, and each returns the index where the next one starts.
        /// The final index goes back to the caller for chaining.
        /// </summary>
        public override int SaveObliqueCoordinates(List<XY> obliqueCoordinates, int startIndex)
        {
            int currentIndex = startIndex;

            foreach (G geom in _geometries)
            {
                currentIndex = geom.SaveObliqueCoordinates(obliqueCoordinates, currentIndex);
            }

            // World coordinates are untouched here, so only the oblique half of the centroid is
            // recomputed.
            UpdateCentroid(false, true);

            return currentIndex;
        }

        public override Geometry Project(ProjectionConverter prjConverter)
        {
            List<G> projectedGeoms = new List<G>();

            foreach (G geom in _geometries)
            {
                projectedGeoms.Add(geom.Project(prjConverter) as G);
            }

            // Returns a new collection with the same FID and leaves this one unchanged.
            return new AbstractGeometryCollection<G>(projectedGeoms, FID);
        }
        public override bool ProjectAnUpdate(ProjectionConverter prjConverter)
        {
            foreach (G geom in _geometries)
            {
                // Stops at the first child that fails. Children already handled stay projected,
                // and bounds and centroid are not refreshed.
                if (!geom.ProjectAnUpdate(prjConverter))
                    return false;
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

            // Only the oblique centroid is recomputed; the world centroid keeps its previous
            // values.
            UpdateCentroid(false, true);
        }
        #endregion

        #region Properties

        public override Bounds Bounds
        {
            get { return _bounds; }
        }

        /// <summary>
        /// Empty only when every child is empty, so a collection with no children counts as empty.
        /// </summary>
        public override bool IsEmpty()
        {
            if (_geometries != null)
                foreach (G geom in _geometries)
                {
                    if (!geom.IsEmpty())
                        return false;
                }

            return true;
        }
        
        public override Point Centroid
        {
            get { return _centroid; }
        }

        /// <summary>
        /// The centroid is the unweighted mean of child centroids, whatever the child sizes. For
        /// example, child centroids (0,0) and (4,2) give (2,1).
        /// </summary>
        public override void UpdateCentroid(bool calculateWorldCentroid, bool calculateObliqueCentroid)
        {
            if (_geometries.Count == 0)
            {
                // Replaces the whole point with the placeholder instead of dividing by a zero
                // count.
                _centroid = new Point(0, 0, -9999, -9999);
                return;
            }

            
            double xSum = 0;
            double ySum = 0;

            double obliqueXSum = 0;
            double obliqueYSum = 0;

            Point centroid;

            foreach (G geom in _geometries)
            {
                centroid = geom.Centroid;
                if (calculateWorldCentroid)
                {
                    xSum += centroid.X;
                    ySum += centroid.Y;
                }
                if(calculateObliqueCentroid)
                {
                    obliqueXSum += centroid.ObliqueX;
                    obliqueYSum += centroid.ObliqueY;
                }
            }

            if (calculateWorldCentroid)
            {
                _centroid.X = xSum / _geometries.Count;
                _centroid.Y = ySum / _geometries.Count;
            }
            if (calculateObliqueCentroid)
            {
                // Convert.ToInt32 rounds halves to even. Oblique sums of 3 and 5 over 2 children
                // give 1.5 → 2 and 2.5 → 2.
                _centroid.ObliqueX = System.Convert.ToInt32(obliqueXSum / _geometries.Count);
                _centroid.ObliqueY = System.Convert.ToInt32(obliqueYSum / _geometries.Count);
            }
        }
        #endregion

        #region GeometryN and all functions for this class

        public int NumGeometries
        {
            get { return _geometries.Count; }
        }

        /// <summary>
        /// Same lookup as the indexer below. An index outside 0..NumGeometries-1 throws
        /// ArgumentOutOfRangeException.
        /// </summary>
        public G  Geometry(int N)
        {
            return _geometries[N];
        }

        public G this[int index]
        {
            get { return _geometries[index]; }
        }

        /// <summary>
        /// Returns a lazily evaluated sequence over the children, so the caller enumerates the
        /// returned value itself.
        /// </summary>
        public System.Collections.Generic.IEnumerable<G> GetEnumerator()
        {
            foreach (G g in this._geometries) yield return g;
        }

        #endregion
    }
        #endregion
}

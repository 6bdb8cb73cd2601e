/*
 * Abstract base for geometries, holding the FID and cached bounds that subclasses set through
 * setFID and UpdateBounds and that callers read through FID and Bounds. Spatial tests, projection,
 * oblique coordinates, equality and cloning are all left to each subclass.
 */
using System;
using System.Collections.Generic;
using Fentafen.Mivolor.Controls;
using Fentafen.Mivolor.Projections;

namespace Fentafen.Mivolor.Geometries {
    public abstract class Geometry: IGeometry, IEquatable<Geometry>, ICloneable {
        #region Members
        protected int InternalFID;
        /// <summary>
        /// Bounds returns this field as last set, so callers that edit vertices call UpdateBounds
        /// afterwards, as the line-drawing tool does.
        /// </summary>
        protected Bounds InternalBounds;
        #endregion Members

        #region Interface Methods
        public abstract bool IsEmpty();
        public abstract int Dimension { get; }
        public abstract bool IsPartiallyInside(Bounds bounds);
        public abstract bool IsCompletelyInside(Bounds bounds);
        public abstract bool ContainsPoint(Map map, double x, double y);
        public abstract void UpdateBounds();
        public abstract void setFID(int fid);
        public abstract List<XY> AsPoints();
        /// <summary>
        /// Point's implementation consumes one list entry from startIndex and returns the index
        /// after it.
        /// </summary>
        public abstract int SaveObliqueCoordinates(List<XY> obliqueCoordinates, int startIndex);
        public abstract IGeometry Project(ProjectionConverter prjConverter);
        public abstract bool ProjectAnUpdate(ProjectionConverter prjConverter);
        public abstract void TransformToDiscreteImage(DiscreteImageInfo discreteImageInfo, bool precise);
        #endregion Interface Methods

        #region Properties
        public Bounds Bounds {
            get {
                return InternalBounds;
            }
        }
        public int FID {
            get { return InternalFID; }
        }
        #endregion Properties

        public abstract bool Equals(Geometry other);

        public abstract object Clone();
    }
}

/*
 * Holds a list of child geometries and answers each geometry query by looping over them. Its
 * bounds are the union of the children's bounds and its dimension is the highest child dimension;
 * point lists, projection, cloning and oblique-coordinate saving are each built child by child in
 * list order. The cached InternalBounds is refreshed by UpdateBounds, which the constructor and
 * the Collection setter both call. The bounds tests use it as a quick reject before asking the
 * children. Subclasses that keep their own typed list override these members so they loop over
 * that list instead.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using DotSpatial.Topology;
using Mivolor.Controls.Projections;
using Mivolor.Controls.Utils;

namespace Mivolor.Controls.Geometries {
	/// <summary>
	/// Base class for geometry collections
	/// </summary>
	public class GeometryCollection : Geometry, IGeometryCollection {
		#region Constructors

		public GeometryCollection() : this(new List<IGeometry>(), -1) { }

		public GeometryCollection(List<IGeometry> geometries) : this(geometries, -1) { }

		/// <summary>
		/// The list reference is stored as given, so later changes to it show through, though the
		/// bounds only follow them once UpdateBounds runs again.
		/// </summary>
		public GeometryCollection(List<IGeometry> geometries, int id) {
			_geometries = geometries;
			setFID(id);
			UpdateBounds();
		}

		#endregion

		#region Overriden non-abstract methods

		public override void setFID(int fid) {
			InternalFID = fid;
		}

		/// <summary>
		/// Returns the highest dimension among the children: an empty collection gives 0, and a mix
		/// of points (0) and lines (1) gives 1.
		/// </summary>
		public override int Dimension {
			get {
				int dim = 0;
				for (int i = 0; i < Collection.Count; i++)
					dim = dim < Collection[i].Dimension ? Collection[i].Dimension : dim;
				return dim;
			}
		}

		/// <summary>
		/// Each child's bounds are refreshed first and then merged. Children without bounds are
		/// skipped, and if none has bounds, or the list is null or empty, InternalBounds stays
		/// null.
		/// </summary>
		public override void UpdateBounds() {
			InternalBounds = null;
			if (_geometries == null || _geometries.Count == 0) return;
			foreach (IGeometry geometry in _geometries) {
				geometry.UpdateBounds();
				if (geometry.Bounds != null)
					if (InternalBounds == null)
						InternalBounds = new Bounds(geometry.Bounds);
					else InternalBounds.Expand(geometry.Bounds);
			}
		}

		/// <summary>
		/// When InternalBounds is null the quick reject is skipped and the answer comes from the
		/// children alone, so an empty collection returns false.
		/// </summary>
		public override bool IsPartiallyInside(Bounds bounds) {
			if (InternalBounds != null && !InternalBounds.Intersects(bounds))
				return false;
			foreach (IGeometry geometry in _geometries)
				if (geometry.IsPartiallyInside(bounds)) return true;
			return false;
		}

		/// <summary>
		/// Returns true only if every child is completely inside; an empty collection passes
		/// vacuously and returns true.
		/// </summary>
		public override bool IsCompletelyInside(Bounds bounds) {
			if (InternalBounds != null && !InternalBounds.Intersects(bounds))
				return false;
			foreach (IGeometry geometry in _geometries)
				if (!geometry.IsCompletelyInside(bounds)) return false;
			return true;
		}

		/// <summary>
		/// Converts the collection to a DotSpatial geometry with the given map, then tests it for
		/// intersection with the point.
		/// </summary>
		public override bool ContainsPoint(Map map, double x, double y) {
			DotSpatial.Topology.GeometryFactory geomFactory = new DotSpatial.Topology.GeometryFactory();
			DotSpatial.Topology.Geometry geom = Utils.GeometryUtils.ToDSGeometryCollection(this, map, geomFactory);
			return Utils.GeometryUtils.intersects(new DotSpatial.Topology.Point(x, y), geom);
		}
		
		public override List<XY> AsPoints() {
			List<XY> points = new List<XY>();
			for (int i = 0; i < _geometries.Count; i++)
				points.AddRange(_geometries[i].AsPoints());
			return points;
		}

		/// <summary>
		/// Each child receives the index returned by the one before it, so children write in list
		/// order. The result is what the last child returned, or startIndex when there are no
		/// children.
		/// </summary>
		public override int SaveObliqueCoordinates(List<XY> obliqueCoordinates, int startIndex) {
			int idx = startIndex;
			for (int i = 0; i < _geometries.Count; i++)
				idx = _geometries[i].SaveObliqueCoordinates(obliqueCoordinates, idx);
			return idx;
		}

		public override IGeometry Project(ProjectionConverter prjConverter) {
			List<IGeometry> projectedGeometries = new List<IGeometry>();
			for (int i = 0; i < _geometries.Count; i++)
				projectedGeometries.Add(_geometries[i].Project(prjConverter));
			return new GeometryCollection(projectedGeometries, this.FID);
		}

		/// <summary>
		/// Stops at the first child that fails and returns false without recomputing bounds;
		/// children before it have already been updated in place.
		/// </summary>
		public override bool ProjectAnUpdate(ProjectionConverter prjConverter) {
			for (int i = 0; i < _geometries.Count; i++)
				if (!_geometries[i].ProjectAnUpdate(prjConverter))
					return false;
			this.UpdateBounds();
			return true;
		}

		/// <summary>
		/// Children are changed in place and InternalBounds is not recomputed here.
		/// </summary>
		public override void TransformToDiscreteImage(DiscreteImageInfo discreteImageInfo, bool precise) {
			for (int i = 0; i < _geometries.Count; i++)
				_geometries[i].TransformToDiscreteImage(discreteImageInfo, precise);
		}

		/// <summary>
		/// Compares children pairwise by position through Collection, so the same geometries in a
		/// different order are not equal.
		/// </summary>
		public override bool Equals(Geometry other) {
			if (other is null) return false;
			if (!(other is GeometryCollection)) return false;
			GeometryCollection o = other as GeometryCollection;
			if (o.Collection.Count != this.Collection.Count) return false;
			for (int i = 0; i < o.Collection.Count; i++)
				if (!(o.Collection[i].Equals(this.Collection[i]))) return false;
			return true;
		}

		#endregion

		#region MultiGeometry Members

		public virtual int NumGeometries => _geometries.Count;

		public virtual IGeometry Geometry(int N) => _geometries[N];

		#endregion
		
		#region IEnumerable Members

		/// <summary>
		/// Iterates Collection; subclasses with their own typed list override this.
		/// </summary>
		public virtual IEnumerator<IGeometry> GetEnumerator() {
			foreach (IGeometry g in this.Collection)
				yield return g;
		}

		IEnumerator IEnumerable.GetEnumerator() {
			return GetEnumerator();
		}

		#endregion

		#region Private fields
		
		private List<IGeometry> _geometries;

		#endregion

		#region Public properties

		public virtual IGeometry this[int index] {
			get { return _geometries[index]; }
		}

		/// <summary>
		/// Setting a new list recomputes the bounds at once.
		/// </summary>
		public virtual List<IGeometry> Collection {
			get { return _geometries; }
			set { 
				_geometries = value;
				UpdateBounds();
			}
		}
		
		#endregion

		/// <summary>
		/// A null list, an empty list, or a list whose children all report empty gives true.
		/// </summary>
		public override bool IsEmpty() {
			if (_geometries == null) return true;
			for (int i = 0; i < _geometries.Count; i++)
				if (!_geometries[i].IsEmpty()) return false;
			return true;
		}

		#region ICloneable Members

		/// <summary>
		/// Children that do not implement ICloneable are left out of the copy; the FID is kept.
		/// </summary>
		public override object Clone() {
			List<IGeometry> g = new List<IGeometry>();
			object o;
			foreach (IGeometry geom in this.Collection) {
				if (geom is ICloneable) {
					o = ((ICloneable)geom).Clone();
					g.Add((IGeometry)o);
				}
			}
			GeometryCollection geoms = new GeometryCollection(g, this.FID);
			return geoms;
		}
		#endregion
	}
}

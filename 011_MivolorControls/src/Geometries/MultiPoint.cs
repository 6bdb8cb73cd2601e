/*
 * Keeps a typed list of points that drives bounds, enumeration, point export, projection and
 * cloning. The inherited Collection is filled from the same points at construction. Bounds are
 * built directly from the point coordinates instead of from each point's own bounds. Projection
 * and cloning produce a new MultiPoint with the same FID. The typed list has to be set before
 * UpdateBounds runs, because the override reads it.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using Mivolor.Controls.Projections;

namespace Mivolor.Controls.Geometries {
	/// <summary>
	/// A class for group of points
	/// </summary>
	public class MultiPoint : GeometryCollection {
		#region Constructors
		public MultiPoint() : this(new List<Point>(), -1) { }

		public MultiPoint(List<Point> points) : this(points, -1) { }
		/// <summary>
		/// _points must be set before Collection, whose setter calls the overridden UpdateBounds.
		/// The implicit base constructor already ran that override while _points was null.
		/// </summary>
		public MultiPoint(List<Point> points, int id) {
			_points = points;
			this.setFID(id);

			// Collection gets a separate list holding the same point objects.
			List<IGeometry> geometries = new List<IGeometry>();
			foreach (Point item in points) {
				geometries.Add(item);
			}
			this.Collection = geometries;
			UpdateBounds();
		}
		
		#endregion

		#region Private fields
		
		private List<Point> _points;
		#endregion
		#region Public properties
		#region Class inherited properties
		public Point this[int n] => _points[n];

		public List<Point> Points {
			get { 
				return _points; 
			}
			// Replacing the points list leaves the base Collection unchanged; Clone follows the
			// points list.
			set {
				_points = value;
				UpdateBounds();
			}
		}
		#endregion

		#region IGeoGeometry imlementation Members
		#region IMultiPoint Members

		public override int NumGeometries {
			get { 
				return _points.Count;
			}
		}

		/// <summary>
		/// This hides rather than overrides the base Geometry(int). A call through a
		/// GeometryCollection or IGeometryCollection reference reaches the base version, which
		/// reads Collection.
		/// </summary>
		public Point Geometry(int N) {
			return _points[N];
		}

		#endregion
		#region IGeometryCollection Members

		#endregion
		public override int Dimension => 0;


		/// <summary>
		/// The first point seeds the box and each later point expands it, so points (1,5) and (4,2)
		/// give X 1..4 and Y 2..5. A null or empty list leaves InternalBounds null, which also
		/// covers the call from the base constructor.
		/// </summary>
		public override void UpdateBounds() {
			InternalBounds = null;
			if (_points == null || _points.Count == 0) return;

			InternalBounds = new Bounds(_points[0].X, _points[0].Y);
			for (int i = 1; i < _points.Count; i++)
				InternalBounds.Expand(_points[i].X, _points[i].Y);
		}
		#endregion
		#endregion

		/// <summary>
		/// Without bounds the quick reject is skipped; an empty list gives false.
		/// </summary>
		public override bool IsPartiallyInside(Bounds bounds) {
			if (InternalBounds != null && !InternalBounds.Intersects(bounds))
				return false;
			foreach (Point geometry in _points)
				if (geometry.IsPartiallyInside(bounds)) return true;
			return false;
		}

		/// <summary>
		/// An empty list passes every check and returns true.
		/// </summary>
		public override bool IsCompletelyInside(Bounds bounds) {
			if (InternalBounds != null && !InternalBounds.Intersects(bounds))
				return false;
			foreach (Point geometry in _points)
				if (!geometry.IsCompletelyInside(bounds)) return false;
			return true;
		}

		/// <summary>
		/// Copies coordinates into new XY values rather than calling each point's AsPoints.
		/// </summary>
		public override List<XY> AsPoints() {
			List<XY> points = new List<XY>();
			for (int i = 0; i < _points.Count; i++)
				points.Add(new XY(_points[i].X, _points[i].Y));
			return points;
		}

		public override int SaveObliqueCoordinates(List<XY> obliqueCoordinates, int startIndex) {
			int idx = startIndex;
			for (int i = 0; i < _points.Count; i++)
				idx = _points[i].SaveObliqueCoordinates(obliqueCoordinates, idx);
			return idx;
		}

		/// <summary>
		/// Each result is cast to Point, so a Project that returns another type throws
		/// InvalidCastException.
		/// </summary>
		public override IGeometry Project(ProjectionConverter prjConverter) {
			List<Point> projectedGeometries = new List<Point>();
			for (int i = 0; i < _points.Count; i++)
				projectedGeometries.Add((Point)_points[i].Project(prjConverter));
			return new MultiPoint(projectedGeometries, this.FID);
		}

		/// <summary>
		/// Bounds are recomputed only when every point succeeds; the first failure returns at once
		/// with earlier points already updated.
		/// </summary>
		public override bool ProjectAnUpdate(ProjectionConverter prjConverter) {
			for (int i = 0; i < _points.Count; i++)
				if (!_points[i].ProjectAnUpdate(prjConverter))
					return false;
			this.UpdateBounds();
			return true;
		}

		/// <summary>
		/// Points change in place and bounds are not recomputed.
		/// </summary>
		public override void TransformToDiscreteImage(DiscreteImageInfo discreteImageInfo, bool precise) {
			for (int i = 0; i < _points.Count; i++)
				_points[i].TransformToDiscreteImage(discreteImageInfo, precise);
		}

		#region IEnumerable Members

		public override IEnumerator<IGeometry> GetEnumerator() {
			foreach (Point p in _points)
				yield return p;
		}
		#endregion

		#region ICloneable Members

		/// <summary>
		/// Only points that implement ICloneable are copied from the points list.
		/// </summary>
		public override object Clone() {
			List<Point> g = new List<Point>();
			object o;
			foreach (IGeometry geom in _points) {
				if (geom is ICloneable) {
					o = ((ICloneable)geom).Clone();
					g.Add((Point)o);
				}
			}
			MultiPoint geoms = new MultiPoint(g, this.FID);
			return geoms;
		}
		#endregion
	}
}

/*
 * Groups line strings in a typed list that drives length, bounds, enumeration, indexing,
 * projection and cloning. The inherited Collection is filled with the same line objects at
 * construction, so base members that work on it also see the lines. Each geometry operation loops
 * over the typed list in order and delegates to each line. Projection returns a new
 * MultiLineString carrying the same FID. The typed list must be assigned before anything calls
 * UpdateBounds, since the override reads it.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using Mivolor.Controls.Projections;

namespace Mivolor.Controls.Geometries {
	/// <summary>
	/// The class for group of lines
	/// </summary>
	public class MultiLineString : MultiCurve {
		#region Constructors
		public MultiLineString() : this(new List<LineString>(),-1) { }

		public MultiLineString(List<LineString> lineStrings) : this(lineStrings,-1) { }
		/// <summary>
		/// _lineStrings is set before Collection because the Collection setter calls the overridden
		/// UpdateBounds, which reads it. The implicit base constructor has already called that
		/// override while the field was still null.
		/// </summary>
		public MultiLineString(List<LineString> lineStrings, int id) {
			_lineStrings = lineStrings;
			this.setFID(id);

			// The base Collection gets its own list holding the same line objects, so later
			// additions to lineStrings do not appear in Collection.
			List<IGeometry> geometries = new List<IGeometry>();
			
			foreach (LineString item in lineStrings) {
				geometries.Add(item);
			}
			this.Collection = geometries;
			UpdateBounds();
		}
		
		#endregion
		#region Private fields
		
		private List<LineString> _lineStrings;
		
		#endregion
		#region Public properties

		#region Class inherited properties
		
		public List<LineString> LineStrings {
			get { 
				return _lineStrings; 
			}
			// Only the typed list changes here and the base Collection keeps the old lines.
			// Enumeration, indexing, Length, projection and Clone follow the typed list.
			set {
				_lineStrings = value;
				UpdateBounds();
			}
		}		
		#endregion

		#region Collection indexers
		public LineString this[int index] {
			get { return _lineStrings[index]; }
		}		
		#endregion

		#region IGeoGeometry imlementation Members

		#region IMultiCurve Members
		/// <summary>
		/// Sums the lengths of the lines: 0 for an empty list, and two lines of length 3 and 4 give
		/// 7.
		/// </summary>
		public override double Length {
			get {
				double length = 0;
				for (int i = 0; i < _lineStrings.Count; i++)
					length += _lineStrings[i].Length;
				return length;
			}
		}
		public override int NumGeometries {
			get { 
				return _lineStrings.Count;
			}
		}
		public override Geometry Geometry(int N) {
			return _lineStrings[N];
		}

		#endregion

		#region IGeometryCollection Members
 

		/// <summary>
		/// Enumerates the typed list rather than the base Collection.
		/// </summary>
		public override IEnumerator<IGeometry> GetEnumerator() {
			foreach (LineString l in _lineStrings)
				yield return l;
		}
		#endregion

		public override int Dimension => 1;

		/// <summary>
		/// The null guard matters because the base constructor calls this override before
		/// _lineStrings is assigned. With no lines, or only lines without bounds, InternalBounds
		/// stays null.
		/// </summary>
		public override void UpdateBounds() {
			InternalBounds = null;
			if (_lineStrings == null || _lineStrings.Count == 0) return;
			foreach (LineString geometry in _lineStrings) {
				geometry.UpdateBounds();
				if (geometry.Bounds != null)
					if (InternalBounds == null)
						InternalBounds = new Bounds(geometry.Bounds);
					else InternalBounds.Expand(geometry.Bounds);
			}
		}
		
		#endregion
		#endregion

		/// <summary>
		/// Without bounds the quick reject is skipped, and an empty list returns false.
		/// </summary>
		public override bool IsPartiallyInside(Bounds bounds) {
			if (InternalBounds != null && !InternalBounds.Intersects(bounds))
				return false;
			foreach (LineString geometry in _lineStrings)
				if (geometry.IsPartiallyInside(bounds)) return true;
			return false;
		}

		/// <summary>
		/// An empty list passes every check and returns true.
		/// </summary>
		public override bool IsCompletelyInside(Bounds bounds) {
			if (InternalBounds != null && !InternalBounds.Intersects(bounds))
				return false;
			foreach (LineString geometry in _lineStrings)
				if (!geometry.IsCompletelyInside(bounds)) return false;
			return true;
		}

		public override List<XY> AsPoints() {
			List<XY> points = new List<XY>();
			for (int i = 0; i < _lineStrings.Count; i++)
				points.AddRange(_lineStrings[i].AsPoints());
			return points;
		}

		/// <summary>
		/// Each line continues writing at the index the previous line returned; with no lines
		/// startIndex comes back unchanged.
		/// </summary>
		public override int SaveObliqueCoordinates(List<XY> obliqueCoordinates, int startIndex) {
			int idx = startIndex;
			for (int i = 0; i < _lineStrings.Count; i++)
				idx = _lineStrings[i].SaveObliqueCoordinates(obliqueCoordinates, idx);
			return idx;
		}

		/// <summary>
		/// Every projected result is cast to LineString, so a line whose Project returns another
		/// geometry type throws InvalidCastException.
		/// </summary>
		public override IGeometry Project(ProjectionConverter prjConverter) {
			List<LineString> projectedGeometries = new List<LineString>();
			for (int i = 0; i < _lineStrings.Count; i++)
				projectedGeometries.Add((LineString)_lineStrings[i].Project(prjConverter));
			return new MultiLineString(projectedGeometries, this.FID);
		}

		/// <summary>
		/// Stops at the first failing line without recomputing bounds; earlier lines remain
		/// updated.
		/// </summary>
		public override bool ProjectAnUpdate(ProjectionConverter prjConverter) {
			for (int i = 0; i < _lineStrings.Count; i++)
				if (!_lineStrings[i].ProjectAnUpdate(prjConverter))
					return false;
			this.UpdateBounds();
			return true;
		}

		/// <summary>
		/// Lines change in place and bounds are not recomputed.
		/// </summary>
		public override void TransformToDiscreteImage(DiscreteImageInfo discreteImageInfo, bool precise) {
			for (int i = 0; i < _lineStrings.Count; i++)
				_lineStrings[i].TransformToDiscreteImage(discreteImageInfo, precise);
		}

		#region ICloneable Members
		/// <summary>
		/// Lines are cloned from the typed list, so the clone reflects LineStrings even if
		/// the base Collection is stale.
		/// </summary>
		public override object Clone() {
			List<LineString> g = new List<LineString>();
			object o;
			foreach (IGeometry geom in _lineStrings) {
				if (geom is ICloneable) {
					o = ((ICloneable)geom).Clone();
					g.Add((LineString)o);
				}
			}
			MultiLineString geoms = new MultiLineString(g, this.FID);
			return geoms;
		}
		#endregion
	}
}

using System;
using System.Collections.Generic;
using Fentafen.Mivolor.Projections;
using Fentafen.Mivolor.Geometries;
using Fentafen.Mivolor.Controls.Utils;
using Fentafen.Mivolor.Controls;

namespace Fentafen.Mivolor.Geometries
{
    /// <summary>
    /// Area
    /// </summary>
    public class Polygon : Geometry
    {
        private LinearRing _exteriorRing;
        private List<LinearRing> _interiorRings;

        public Polygon(LinearRing exteriorRing, List<LinearRing> interiorRings, int id)
        {
            this.setFID(id);

            _exteriorRing = exteriorRing;
            _interiorRings = interiorRings;

            // UpdateBounds reads _exteriorRing.Vertices, so the exterior ring must not be null
            // here.
            UpdateBounds();
        }

        public Polygon(LinearRing exteriorRing, List<LinearRing> interiorRings )
            : this(exteriorRing, interiorRings, -1)
        {
        }

        public Polygon(LinearRing exteriorRing)
            : this(exteriorRing, new List<LinearRing>(), -1)
        {
        }

        public Polygon()
            : this(new LinearRing(), new List<LinearRing>() , -1)
        {
        }
        /// <summary>
        /// Get/Set the exterior ring
        /// </summary>
        public LinearRing ExteriorRing
        {
            get
            {
                return _exteriorRing;
            }

            set
            {
                _exteriorRing = value;
                UpdateBounds();
            }
        }

           /// <summary>
        /// Get/Set the interior ring
        /// </summary>
        public List<LinearRing> InteriorRings
        {
            get
            {
                return _interiorRings;
            }

            set
            {
                // No UpdateBounds here, because the bounds never depend on the interior rings.
                _interiorRings = value;
            }
        }

        /// <returns> Nth interior ring </returns>
        public LinearRing InteriorRing( int N)
        {
            return _interiorRings[N];
        }

        /// <summary>
        /// Get the number of interior rings in this Polygon.
        /// </summary>
        public int NumInteriorRing
        {
            get
            {
                return _interiorRings.Count;
            }
        }

        /// <summary>
        /// Calculate the area of this polygon.
        /// Outer rings has positive direction and inners has negative. 
        /// </summary>
        public double Area
        {
            get
            {
                double ret = 0;

                // Add the exterior ring to the area
                ret = ret + _exteriorRing.Area;

                // Get the direction of the area. A ccw ring is a area,
                // a ring with cw direction is a hole
                bool topCCW = _exteriorRing.IsCCW();

                // For all inner rings...
                for (int i = 0; i < _interiorRings.Count; i++)
                {
                    // Add the area to the ret variable
                    // if the direction of the ring is different
                    // from the out ring or subtract if it's the same direction.
                    if (_interiorRings[i].IsCCW() != topCCW)
                    {
                        ret = ret - _interiorRings[i].Area;
                    }
                    else
                    {
                        ret = ret + _interiorRings[i].Area;
                    }
                }

                // Return the calculated area
                return ret;
            }
        }


        /// <summary>
        /// Calculate the area of this polygon.
        /// Outer rings has positive direction and inners has negative. 
        /// </summary>
        public double MercatorArea
        {
            get
            {
                double ret = 0;

                // Add the exterior ring to the area
                ret = ret + _exteriorRing.MercatorArea;

                // Get the direction of the area. A ccw ring is a area,
                // a ring with cw direction is a hole
                bool topCCW = _exteriorRing.IsCCW();

                // For all inner rings...
                for (int i = 0; i < _interiorRings.Count; i++)
                {
                    // Add the area to the ret variable
                    // if the direction of the ring is different
                    // from the out ring or subtract if it's the same direction.
                    if (_interiorRings[i].IsCCW() != topCCW)
                    {
                        ret = ret - _interiorRings[i].MercatorArea;
                    }
                    else
                    {
                        ret = ret + _interiorRings[i].MercatorArea;
                    }
                }

                // Return the calculated area
                return ret;
            }
        }
        public override void setFID( int fid)
        {
            this.InternalFID = fid;
        }

        public override bool IsEmpty()
        {
            return ExteriorRing == null || ExteriorRing.Vertices.Count == 0;
        }

        public override int Dimension
        {
            get
            {
                return 2;
            }
        }

        /// <summary>
        /// Bounds come from the exterior ring alone, since holes lie within it. An empty ring
        /// leaves InternalBounds null instead of a zero-size box.
        /// </summary>
        public override void UpdateBounds()
        {

            // Cleared first so an empty ring never keeps the bounds of earlier vertices.
            InternalBounds = null;
            if (_exteriorRing.Vertices == null || _exteriorRing.Vertices.Count == 0)
            {
                return;
            }
            InternalBounds = new Bounds(_exteriorRing.Vertices[0].X, _exteriorRing.Vertices[0].Y);

            for (int i = 1; i < _exteriorRing.Vertices.Count; i++)
            {
                InternalBounds.Expand(
                    _exteriorRing.Vertices[i].X,
                    _exteriorRing.Vertices[i].Y);

            }

        }

        public override bool IsPartiallyInside(Bounds bounds)
        {
            // Quick bounding-box reject. When InternalBounds is null (empty ring) this is skipped
            // and the ring test decides.
            if (InternalBounds != null && !InternalBounds.Intersects(bounds))
            {
                return false;
            }

            // More accurant test with linear ring
            return ExteriorRing.IsPartiallyInside(bounds);
        }

        public override bool IsCompletelyInside(Bounds bounds)
        {
            if (InternalBounds != null && !InternalBounds.Intersects(bounds))
            {
                return false;
            }

            // More accurant test with linear ring
            return _exteriorRing.IsCompletelyInside(bounds);
        }

        /// <summary>
        /// Checks whether a point is inside the polygon
        /// </summary>
        /// <param name="map">The map.</param>
        /// <param name="x">The x in map coordinates</param>
        /// <param name="y">The y in map coordinates</param>
        /// <returns></returns>
        public override bool ContainsPoint(Map map, double x, double y)
        {
            DotSpatial.Topology.GeometryFactory geomFac = new DotSpatial.Topology.GeometryFactory();
            // A DotSpatial polygon is rebuilt through the map on every call, so the test uses the
            // map's view of the shape.
            DotSpatial.Topology.Geometry DSPoly = GeometryUtils.ToDSPolygon(this, map,geomFac);
            return GeometryUtils.intersects(new DotSpatial.Topology.Point(x, y), DSPoly);

        }

        public override List<XY> AsPoints()
        {
            List<XY> points = new List<XY>();
            points.AddRange(_exteriorRing.AsPoints());
            for (int i = 0; i < this._interiorRings.Count; i++)
            {
                points.AddRange(_interiorRings[i].AsPoints());
            }
            return points;
        }
        public override int SaveObliqueCoordinates(List<XY> obliqueCoordinates, int startIndex)
        {
            int currentIndex = startIndex;

            // Exterior first, then holes in list order, the same order as AsPoints. Each ring
            // returns the next free index for the one after it.
            currentIndex = _exteriorRing.SaveObliqueCoordinates(obliqueCoordinates, currentIndex);
            for (int i = 0; i < this._interiorRings.Count; i++)
            {
                currentIndex = _interiorRings[i].SaveObliqueCoordinates(obliqueCoordinates, currentIndex);
            }
            return currentIndex;
        }
        public override IGeometry Project(ProjectionConverter prjConverter)
        {
            if (_exteriorRing == null) throw new Exception("Polygon has no exterior ring");
            // The single-ring constructor gives the copy an empty hole list and bounds from the
            // projected exterior. A null _interiorRings therefore becomes an empty list.
            Polygon projectedPolygon = new Polygon((LinearRing)_exteriorRing.Project(prjConverter)); ;
            // The FID is carried over because the constructor used above sets it to -1.
            projectedPolygon.setFID(this.FID);
            if (_interiorRings != null)
            {
                List<LinearRing> interrings = new List<LinearRing>();
                for (int i = 0; i < _interiorRings.Count; i++)
                {
                    interrings.Add( (LinearRing ) _interiorRings[i].Project(prjConverter));
                    
                }
                projectedPolygon.InteriorRings = interrings;
            }


            return projectedPolygon;
        }
        public override bool ProjectAnUpdate(ProjectionConverter prjConverter)
        {
            if (_exteriorRing == null) throw new Exception("Polygon has no exterior ring");

            // Interior rings are projected before the exterior, and the method stops at the first
            // ring that fails. Rings projected before the failure keep their new coordinates, and
            // the bounds are then left as they were.
            if (_interiorRings != null)
                for (int i = 0; i < _interiorRings.Count; i++)
                    if (!_interiorRings[i].ProjectAnUpdate(prjConverter)) return false;

            if (!_exteriorRing.ProjectAnUpdate(prjConverter)) return false;

            // Run only after the exterior ring has moved, so the bounds match the new coordinates.
            UpdateBounds();
            return true;
        }
        public override void TransformToDiscreteImage(Fentafen.Mivolor.Controls.DiscreteImageInfo discreteImageInfo, bool precise)
        {
            if (_exteriorRing != null)
                 _exteriorRing.TransformToDiscreteImage(discreteImageInfo, precise);

            if (_interiorRings != null)
                for (int i = 0; i < _interiorRings.Count; i++)
                    _interiorRings[i].TransformToDiscreteImage(discreteImageInfo, precise);
        }
        public override bool Equals(Geometry other)
        {
            if (other == null) return false;
            
            if (! (other is Polygon)) return false;

            Polygon otherPolygon = other as Polygon;

            // Holes must match pairwise in list order, so the same holes in another order compare
            // unequal.
            if (!otherPolygon.ExteriorRing.Equals(this.ExteriorRing)) return false;

            if (otherPolygon.InteriorRings.Count != this.InteriorRings.Count) return false;

            for (int i=0; i< otherPolygon.InteriorRings.Count; i++)
            {
                if (!otherPolygon.InteriorRings[i].Equals(this.InteriorRings[i])) return false;
            }
            return true;
        }
        public override object Clone()
        {
            // Deep copy: every ring is cloned, so editing the clone leaves this polygon unchanged.
            // The FID is kept.
            LinearRing exteriorRing = (LinearRing)_exteriorRing.Clone();
            List<LinearRing> interiorRings = new List<LinearRing>();
            foreach (LinearRing inner in _interiorRings)
            {
                interiorRings.Add( (LinearRing) inner.Clone());
            }
            Polygon clone = new Polygon(exteriorRing, interiorRings, this.FID);
            return clone;
        }

        /// <summary>
        /// Finds the first exterior edge, in vertex order, that the map point (x, y) intersects,
        /// and returns the index of that edge's end vertex. The closing edge from the last vertex
        /// back to vertex 0 returns Count. For example, with 4 vertices a hit on edge 3→0 returns
        /// 4. Returns -1 for fewer than 2 vertices or no hit.
        /// </summary>
        internal int FindLastIndexOfLineSegment(Map map, double x, double y)
        {
            int LastSelectedIndex = -1;
            DotSpatial.Topology.GeometryFactory geomFac = new DotSpatial.Topology.GeometryFactory();
            if (ExteriorRing.Vertices.Count > 1)
            {
                if (ExteriorRing.Vertices.Count == 2)
                {
                    // With only two vertices there is a single edge, so 1 is returned without
                    // testing the point.
                    LastSelectedIndex = 1;
                }
                else
                {
                    List<Point> VertCorridor = new List<Point>();
                    for (int i = 0; i < ExteriorRing.Vertices.Count;i++ )
                    {
                        VertCorridor.Clear();
                        VertCorridor.Add(ExteriorRing.Vertices[i]);
                        if (i != ExteriorRing.Vertices.Count - 1)
                        {
                            VertCorridor.Add(ExteriorRing.Vertices[i+1]);
                        }
                        else
                        {
                            // The last edge closes the ring back to the first vertex.
                            VertCorridor.Add(ExteriorRing.Vertices[0]);
                        }
                        LineString LSstring = new LineString(VertCorridor);
                        DotSpatial.Topology.Geometry DSLine = GeometryUtils.ToDSLineString(LSstring, map, geomFac);
                        if (GeometryUtils.intersects (new DotSpatial.Topology.Point (x, y),DSLine))
                        {
                            // i+1, not i: the index after the edge's start vertex.
                            LastSelectedIndex =i+1;
                            break;
                        }  
                    }
                 }
            }

            return LastSelectedIndex;
        }
    }


}

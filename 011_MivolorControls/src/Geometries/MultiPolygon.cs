/*
 * Models a two-dimensional geometry made of several polygons, and passes most operations on to
 * each polygon in list order. The polygons are held twice: in its own list and in the inherited
 * Collection, which the constructor and the Polygons setter fill. Bounds are the union of the
 * polygons' bounds and are used to reject disjoint queries early.
 */
using System;
using System.Collections.Generic;
using Mivolor.Controls.Geometries;
using Mivolor.Controls.Projections;


namespace Mivolor.Controls.Geometries
{
  public class MultiPolygon : GeometryCollection
  {
    List<Polygon> _polygons;

    /// <summary>
    /// A FID of -1 is the default when none is given.
    /// </summary>
    public MultiPolygon() : this(new List<Polygon>(), -1) { }

    public MultiPolygon(List<Polygon> polygons)
      : this(polygons, -1)
    {
    }

    public MultiPolygon(List<Polygon> polygons, int id)
    {
      this._polygons = polygons;
      setFID(id);

      List<IGeometry> collection = new List<IGeometry>();

      foreach (Polygon polygon in polygons)
      {
        collection.Add(polygon);
      }

      Collection = collection;

      UpdateBounds();
    }

    public List<Polygon> Polygons
    {
      get
      {
        return _polygons;
      }
      set
      {
        _polygons = value;
        if (value != null)
          Collection = new List<IGeometry>(value);
        // With a null value, Collection keeps its old contents while bounds are cleared.
        UpdateBounds();
      }
    }
    public Polygon this[int index]
    { get { return _polygons[index]; } }

    public override int Dimension
    {
      get
      {
        return 2;
      }
    }

    /// <summary>
    /// Refreshes each polygon's bounds first, then merges the non-null ones, so bounds stay null
    /// when there are no polygons.
    /// </summary>
    public override void UpdateBounds()
    {
      InternalBounds = null;
    	if (_polygons == null || _polygons.Count == 0)
    		return;

      foreach (Polygon polygon in _polygons)
      {
        polygon.UpdateBounds();
        if (polygon.Bounds != null)
        {
          if (InternalBounds == null)
            InternalBounds = new Bounds(polygon.Bounds);
          else
            InternalBounds.Expand(polygon.Bounds);
        }
      }
    }

    /// <summary>
    /// True as soon as any polygon touches the bounds.
    /// </summary>
    public override bool IsPartiallyInside(Bounds bounds)
    {
      if (InternalBounds != null && !InternalBounds.Intersects(bounds))
        return false;


      foreach (Polygon polygon in _polygons)
      {
        if (polygon.IsPartiallyInside(bounds))
          return true;
      }


      return false;
    }

    /// <summary>
    /// Every polygon must be inside; with no polygons, bounds are null, so the result is true.
    /// </summary>
    public override bool IsCompletelyInside(Bounds bounds)
    {
      if (InternalBounds != null && !InternalBounds.Intersects(bounds))
        return false;

      foreach (Polygon polygon in _polygons)
      {
        if (!polygon.IsCompletelyInside(bounds))
          return false;
      }

      return true;
    }

    public override List<XY> AsPoints()
    {
      List<XY> res = new List<XY>();

      for (int i = 0; i < _polygons.Count; i++)
      {
        res.AddRange(_polygons[i].AsPoints());
      }

      return res;
    }

    /// <summary>
    /// The index returned by each polygon is passed to the next one, so the coordinates of all
    /// polygons follow one another from startIndex, and the final index is returned.
    /// </summary>
    public override int SaveObliqueCoordinates(List<XY> obliqueCoordinates, int startIndex)
    {
      int lastIndex = startIndex;

      for (int i = 0; i < _polygons.Count; i++)
      {
        lastIndex = _polygons[i].SaveObliqueCoordinates(obliqueCoordinates, lastIndex);
      }

      return lastIndex;
    }

    /// <summary>
    /// Builds a new projected MultiPolygon with the same FID and leaves this one unchanged.
    /// </summary>
    public override IGeometry Project(ProjectionConverter prjConverter)
    {
      List<Polygon> polygons = new List<Polygon>();
      for (int i = 0; i < _polygons.Count; i++)
      {
        polygons.Add((Polygon)_polygons[i].Project(prjConverter));
      }
      return new MultiPolygon(polygons, FID);
    }

    /// <summary>
    /// Projects in place and stops at the first polygon that fails; polygons before it stay
    /// projected, and bounds are recomputed only when all succeed.
    /// </summary>
    public override bool ProjectAnUpdate(ProjectionConverter prjConverter)
    {
      for (int i = 0; i < _polygons.Count; i++)
      {
        if (!_polygons[i].ProjectAnUpdate(prjConverter)) return false;
      }
      UpdateBounds();
      return true;
    }

    public override void TransformToDiscreteImage(DiscreteImageInfo discreteImageInfo, bool precise)
    {
      for (int i = 0; i < _polygons.Count; i++)
      {
        _polygons[i].TransformToDiscreteImage(discreteImageInfo, precise);
      }
    }
    public Double Area
    {
      get
      {
        double res = 0.0;
        for (int i = 0; i < _polygons.Count; i++)
        {
          res += _polygons[i].Area;
        }
        return res;
      }
    }

    public override IGeometry Geometry(int N)

    {
      return _polygons[N];
    }

    public override System.Collections.Generic.IEnumerator<IGeometry> GetEnumerator()
    {
      foreach (Polygon gp in _polygons)
        yield return gp;
    }

    /// <summary>
    /// Clones from Collection rather than the polygon list, skipping entries that are not
    /// ICloneable.
    /// </summary>
    public override object Clone()
    {
      List<Polygon> polygons = new List<Polygon>();
      foreach (IGeometry geom in Collection)

      {
        if (geom is ICloneable)

        {
          Object clone = ((ICloneable)geom).Clone();
          polygons.Add((Polygon)clone);
        }
      }
      MultiPolygon cloneMultiPolygon = new MultiPolygon(polygons, FID);
      return cloneMultiPolygon;
    }
  }
}

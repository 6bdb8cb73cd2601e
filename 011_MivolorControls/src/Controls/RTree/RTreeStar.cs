/*
 * Keeps features in an R-tree keyed by their bounds and tracks the union of all added bounds as
 * the layer extent. Only Clear creates the tree, so Clear must run before Add, Delete or
 * InvokeForAllVisible.
 */
using System.Collections.Generic;

namespace Mivolor.Controls.Controls.RTree
{
    public class RTreeStar
    {
        Mivolor.Controls.RTree.RTree<Feature> _features;
        Bounds _layerBounds;

        public RTreeStar()
        {
        }

        public void Add(Feature item, Bounds bounds)
        {
            // A feature without bounds is not indexed.
            if (bounds != null)
            {
                Mivolor.Controls.RTree.Rectangle aRect = new Mivolor.Controls.RTree.Rectangle(bounds.Top, bounds.Left, bounds.Bottom, bounds.Right, 0.0, 0.0);
                _features.Add(aRect, item);

                if (_layerBounds == null)
                {
                    // The first bounds seed a new Bounds instance, so later Expand calls never
                    // alter the object the caller passed in.
                    _layerBounds = new Bounds(bounds);
                }
                else
                {
                    _layerBounds.Expand(bounds);
                }
            }            
        }

        public void Delete(Feature iItem)
        {
            // A feature without bounds was never indexed.
            if (iItem.Bounds == null) return;
            // The key comes from the feature's own Bounds, not from the bounds given to Add, and
            // Delete leaves the layer extent unchanged.
            Mivolor.Controls.RTree.Rectangle aRect = new Mivolor.Controls.RTree.Rectangle(iItem.Bounds.Top, iItem.Bounds.Left, iItem.Bounds.Bottom, iItem.Bounds.Right, 0.0, 0.0);
            _features.Delete(aRect, iItem);
        }

        public void Clear()
        {
            _features = new Mivolor.Controls.RTree.RTree<Feature>();
            _layerBounds = null;
        }

        public List<Feature> InvokeForAllVisible(Bounds visibleArea)
        {
            List<Feature> retval = null;
            Mivolor.Controls.RTree.Rectangle aRect = new Mivolor.Controls.RTree.Rectangle(visibleArea.Top, visibleArea.Left, visibleArea.Bottom, visibleArea.Right, 0.0, 0.0);

            retval = _features.Intersects(aRect);

            return retval;
        }

        public Bounds GetBounds()
        {
            // This is null until a feature with bounds is added after Clear, and callers get the
            // live extent instance rather than a separate one.
            return _layerBounds;
        }
    }
}

/*
 * Keeps features in a spatial index so the map can fetch those that fall in a visible area, and
 * tracks the combined extent of everything added. Add inserts a feature under a rectangle built
 * from its bounds and grows the extent. Delete rebuilds the same kind of rectangle from the
 * feature's Bounds to remove it. Clear replaces the tree and forgets the extent, and
 * InvokeForAllVisible queries the tree with a rectangle built the same way from the visible area.
 */
using System.Collections.Generic;
using System.Drawing;
using DotSpatial.Data;
using Mivolor.Controls.RTree;

namespace Mivolor.Controls.Controls.RTree
{
    public class MapRTree 
    {
        /// <summary>
        /// Union of all bounds passed to Add since construction or the last Clear; null until then,
        /// and Delete does not shrink it.
        /// </summary>
        private Bounds _layerBounds;

        private Mivolor.Controls.RTree.RTree<Feature> _features =
            new Mivolor.Controls.RTree.RTree<Feature>();

        public MapRTree()
        {
        }

        public void Add(Feature item, Bounds bounds)
        {
            // A feature without bounds is not indexed.
            if (bounds != null)
            {
                Mivolor.Controls.RTree.Rectangle rect =
                    new Mivolor.Controls.RTree.Rectangle(bounds.Top, bounds.Left, bounds.Bottom, bounds.Right, 0, 0);
                _features.Add(rect, item);

                if (this._layerBounds == null)
                {
                    // The first indexed feature starts the extent as a new Bounds object; later
                    // ones are merged into that object with Expand.
                    this._layerBounds = new Bounds(bounds);
                }
                else
                {
                    this._layerBounds.Expand(bounds);
                }
            }
        }

        public void Delete(Feature iItem)
        {
            // Removal uses the feature's current Bounds, which must match the rectangle the
            // feature was added with. A feature without bounds was never indexed.
            if (iItem.Bounds == null) return;
            Mivolor.Controls.RTree.Rectangle rect = new Mivolor.Controls.RTree.Rectangle(iItem.Bounds.Top, iItem.Bounds.Left, iItem.Bounds.Bottom, iItem.Bounds.Right, 0, 0);
            _features.Delete(rect, iItem);
        }

        public void Clear()
        {
            _features = new Mivolor.Controls.RTree.RTree<Feature>();
            _layerBounds = null;
        }

        public List<Feature> InvokeForAllVisible(Bounds visibleArea)
        {
            var rect= new Mivolor.Controls.RTree.Rectangle(
                    visibleArea.Top,
                    visibleArea.Left,
                    visibleArea.Bottom,
                    visibleArea.Right,
                    0,
                    0
                );

            return _features.Intersects(rect);
        }

        public Bounds GetBounds()
        {
            return _layerBounds;
        }
    }
}

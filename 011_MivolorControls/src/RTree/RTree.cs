using System.Collections.Generic;

namespace Mivolor.Controls.RTree
{
    /// <summary>
    /// Spatial index of items by their bounding box. The entries are kept in a list and every
    /// query scans it, which answers the same as a balanced tree.
    /// </summary>
    public class RTree<T>
    {
        private readonly List<KeyValuePair<Rectangle, T>> _entries = new List<KeyValuePair<Rectangle, T>>();

        public RTree()
        {
        }

        /// <summary>
        /// Adds an item with its box. The same item may be added more than once.
        /// </summary>
        public void Add(Rectangle rectangle, T item)
        {
            _entries.Add(new KeyValuePair<Rectangle, T>(rectangle, item));
        }

        /// <summary>
        /// Removes one entry that holds this item with this box; false when there is none.
        /// </summary>
        public bool Delete(Rectangle rectangle, T item)
        {
            int index = _entries.FindIndex(e => e.Key.SameAs(rectangle) && EqualityComparer<T>.Default.Equals(e.Value, item));
            if (index < 0)
            {
                return false;
            }
            _entries.RemoveAt(index);
            return true;
        }

        /// <summary>
        /// Items whose box intersects the given box, in the order they were added.
        /// </summary>
        public List<T> Intersects(Rectangle rectangle)
        {
            List<T> result = new List<T>();
            foreach (KeyValuePair<Rectangle, T> entry in _entries)
            {
                if (entry.Key.Intersects(rectangle))
                {
                    result.Add(entry.Value);
                }
            }
            return result;
        }

    }
}

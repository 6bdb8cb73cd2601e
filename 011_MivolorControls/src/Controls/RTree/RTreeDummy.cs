/*
 * Stores items with their bounds in a plain list and answers visibility queries by a linear scan.
 * It keeps a running union of all added bounds as the layer extent.
 */
using System.Collections.Generic;

namespace Mivolor.Controls.Controls.RTree
{
	public class RTreeDummy<T>
	{
		#region MemberFields

		private Bounds _layerBounds;
		private List<RTreeGeometry<T>> _features = new List<RTreeGeometry<T>>();

		public class RTreeGeometry<T1>
		{
			public T1 Item;

			public Bounds Bounds;

			public RTreeGeometry(T1 item, Bounds bounds)
			{
				Item = item;
				Bounds = bounds;
			}
		}

		#endregion
		
		#region Public methods

		public RTreeDummy()
		{
		}

		/// <summary>
		/// Null bounds are stored but are never returned by InvokeForAllVisible and leave the
		/// extent unchanged. The first non-null bounds start the extent, and later ones expand it.
		/// </summary>
		public void Add(T item, Bounds bounds)
		{
			_features.Add(new RTreeGeometry<T>(item, bounds));

			// update bounds
			if (bounds != null)
			{
				if (_layerBounds == null)
				{
					_layerBounds = new Bounds(bounds);
				}
				else
				{
					_layerBounds.Expand(bounds);
				}
			}
		}

		/// <summary>
		/// Removes every entry whose item equals the argument; the extent is not shrunk, so
		/// GetBounds can still cover removed items until Clear.
		/// </summary>
		public void Delete(T iItem)
		{
			_features.RemoveAll(item => item.Item.Equals(iItem));
		}

		public void Clear()
		{
			_features.Clear();
			_layerBounds = null;
		}

		/// <summary>
		/// Returns matching items in insertion order and skips entries with null bounds.
		/// </summary>
		public List<T> InvokeForAllVisible(Bounds visibleArea)
		{
			List<T> list = new List<T>();
			foreach (RTreeGeometry<T> item in _features)
			{
				if (item.Bounds != null && item.Bounds.Intersects(visibleArea))
				{
					list.Add(item.Item);
				}
			}
			return list;
		}

		/// <summary>
		/// Null until some non-null bounds has been added.
		/// </summary>
		public Bounds GetBounds()
		{
			return _layerBounds;
		}

		#endregion
	}
}

using System;
using System.Collections.Generic;
using System.Linq;
using Fentafen.Mivolor;
using Fentafen.Mivolor.Geometries;
using Fentafen.Mivolor.Projections;

namespace Fentafen.Mivolor.Geometries
{
    /// <summary>
    /// A set of line strings treated as one curve geometry. Bounds, length and containment are all
    /// derived from the line strings in _lineStrings, in list order.
    /// </summary>
    public class MultiLineString : MultiCurve
    {
        #region Properties

        // Line strings are stored in this list.
        private List<LineString> _lineStrings;

        #endregion

        #region Constructors
        /// <summary>
        ///  Creates an empty multi line string with no line strings.
        ///  Used when initializing before addition of line strings.
        /// </summary>
        public MultiLineString()
            : this(new List<LineString>(), -1)
        { }


        /// <summary>
        /// Constructs a new multi line string from a set of line strings
        /// </summary>
        /// <param name="lineStrings">Line strings for the multi line string</param>
        public MultiLineString(List<LineString> lineStrings)
            : this(lineStrings, -1)
        { }

        /// <summary>
        /// Constructs a new multi line string from a set of line strings
        /// </summary>
        /// <param name="lineStrings">Line strings for the multi line string</param>
        /// <param name="id">Feature id</param>
        public MultiLineString(List<LineString> lineStrings, int id)
        {
            // Set the list of line strings
            _lineStrings = lineStrings;

            // Set the id
            setFID(id);

            // Setup a list for geometries
            List<IGeometry> geometryList = new List<IGeometry>();

            // loop all line strings in the list
            foreach (LineString lineString in lineStrings)
            {
                // Add the line string to the geometry list
                geometryList.Add(lineString);
            }

            // Add to collection
            this.Collection = geometryList;

            // Update bounds
            this.UpdateBounds();
        }
        #endregion

        #region Properties

        /// <summary>
        /// Assigning a new list recomputes bounds from it.
        /// </summary>
        public List<LineString> LineStrings
        {
            get
            {
                return _lineStrings;
            }
            set
            {
                _lineStrings = value;
                UpdateBounds();
            }
        }
        #endregion

        #region Implementation of IGeometry Interface - Accessors

        /// <summary>
        /// Accessor for a specified line string
        /// </summary>
        /// <param name="index">index (in list) of line string to get</param>
        /// <returns>The line string at the given index</returns>
        public LineString this[int index]
        {
            get
            {
                // An out-of-range index throws ArgumentOutOfRangeException from the underlying
                // List.
                return _lineStrings[index];
            }
        }


        /// <summary>
        /// Calculates and returns the length of the line;
        /// </summary>
        public override double Length
        {
            get
            {
                double lineStringLength = 0;

                // An empty list yields a length of 0.
                for (int lineStringIndex = 0; lineStringIndex < _lineStrings.Count; lineStringIndex++)
                {
                    lineStringLength += _lineStrings[lineStringIndex].Length;
                }

                return lineStringLength;
            }
        }
        #endregion

        /// <summary>
        /// Returns the number of geometries in the collection.
        /// </summary>
        public override int NumGeometries
        {
            get
            {
                return _lineStrings.Count;
            }
        }

        /// <summary>
        /// Returns the geometry with the specified index.
        /// </summary>
        /// <remarks>The number of geometries can be found via <see cref="NumGeometries"/>.</remarks>
        /// <param name="N">Index of the geometry to return.</param>
        /// <returns></returns>
        public override Geometry Geometry(int N)
        {
            // Valid indexes run from 0 to NumGeometries - 1, as for the indexer.
            return _lineStrings[N];
        }

        /// <summary>
        /// Returns the geometry enumerator.
        /// </summary>
        public override IEnumerator<IGeometry> GetEnumerator()
        {
            foreach (LineString lineString in _lineStrings)
            {
                yield return lineString;
            }
        }

        /// <summary>
        ///  Geometry dimension
        /// </summary>
        public override int Dimension
        {
            // Line strings are one-dimensional.
            get { return 1; }
        }


        /// <summary>
        /// Updates geometry bounds.
        /// </summary>
        public override void UpdateBounds()
        {
            // Exit if geometry contains no line strings
            InternalBounds = null;
            // Bounds stay null for a null or empty list, so callers must handle a null
            // InternalBounds.
            if (_lineStrings == null || _lineStrings.Count == 0) return;

            // calculate the geometry bounds
            foreach (LineString geometry in _lineStrings)
            {
                // Each child recomputes its own bounds first, so the union is never built from
                // stale child boxes.
                geometry.UpdateBounds();
                // Line strings without bounds are skipped; if none has bounds, InternalBounds
                // stays null.
                if (geometry.Bounds != null)
                {
                    if (InternalBounds == null)
                    {
                        // A new Bounds object starts the union, so the Expand calls below grow
                        // this object rather than a child's Bounds instance.
                        InternalBounds = new Bounds(geometry.Bounds);
                    }
                    else
                    {
                        InternalBounds.Expand(geometry.Bounds);
                    }
                }
            }
        }

        #region Implementation of INumerableGeometry

        /// <summary>
        /// Returns <b>true</b> if any line string is partially inside the given bounds.
        /// </summary>
        /// <param name="bounds">Bounds.</param>
        /// <returns></returns>
        public override bool IsPartiallyInside(Bounds bounds)
        {
            // Quick reject when the combined box misses the given bounds. With null InternalBounds
            // the per-line checks decide, and an empty list returns false.
            if (InternalBounds != null && !(InternalBounds.Intersects(bounds))) return false;

            // check if any line string is inside the bounds
            foreach (LineString geometry in _lineStrings)
            {
                if (geometry.IsPartiallyInside(bounds)) return (true);
            }

            return false;
        }

        /// <summary>
        /// Returns <b>true</b> if all vertices are inside the given bounds.
        /// </summary>
        /// <param name="bounds">Bounds.</param>
        /// <returns>True if all vertices are inside the rectangle.</returns>
        public override bool IsCompletelyInside(Bounds bounds)
        {
            // Same quick reject as above. With no line strings the loop does nothing and the
            // result is true.
            if (InternalBounds != null && !(InternalBounds.Intersects(bounds))) return false;

            // check all line strings for the bounds
            foreach (LineString geometry in _lineStrings)
            {
                // One line string not fully inside is enough to return false.
                if (!geometry.IsCompletelyInside(bounds)) return false;
            }

            // if we get here it means all vertices
            // are inside the rectangle
            return true;
        }

        #region Transformation and Saving

        /// <summary>
        /// Returns the list of XYs that build this multi line string
        /// </summary>
        /// <returns>List of XYs</returns>
        public override List<XY> AsPoints()
        {
            // Setup coordinate list
            List<XY> vertices = new List<XY>();
            for (int index = 0; index < _lineStrings.Count; index++)
            {
                vertices.AddRange(_lineStrings[index].AsPoints());
            }

            // Return vertices as list
            return vertices;
        }

        /// <summary>
        /// Saves the geometry's vertices as oblique coordinates
        /// (x and row, y and col) starting from startIndex in the list.
        /// Used for transformation.
        /// </summary>
        /// <param name="obliqueCoordinates">List of oblique coords.</param>
        /// <param name="startIndex">Index to start adding at</param>
        /// <returns></returns>
        public override int SaveObliqueCoordinates(List<XY> obliqueCoordinates, int startIndex)
        {
            int currentIndex = startIndex;

            // save coordinates to array list for conversion
            for (int index = 0; index < _lineStrings.Count; index++)
            {
                // The index returned by each line string is the start for the next one, so they
                // write one after another in list order; the last value goes back to the caller.
                currentIndex = _lineStrings[index].SaveObliqueCoordinates(obliqueCoordinates, currentIndex);
            }

            return currentIndex;
        }

        /// <summary>
        /// Returns a transformed/ converted/ projected copy of the multi line string.
        /// </summary>
        /// <param name="prjConverter">Converter.</param>
        /// <returns>Transformed copy of multi line string.</returns>
        public override IGeometry Project(ProjectionConverter prjConverter)
        {
            // Create a projected copy of each line string
            List<LineString> newGeometry = new List<LineString>();

            for (int index = 0; index < _lineStrings.Count; index++)
            {
                // Each projected part must be a LineString; any other type makes this cast throw
                // InvalidCastException.
                newGeometry.Add((LineString)_lineStrings[index].Project(prjConverter));
            }

            // The copy keeps this FID, and its constructor computes bounds from the projected
            // parts.
            return new MultiLineString(newGeometry, this.FID);
        }

        /// <summary>
        /// Transforms the vertices of this geometry.
        /// </summary>
        /// <param name="prjConverter">Converter.</param>
        /// <returns>True if transformation was successful.</returns>
        public override bool ProjectAnUpdate(ProjectionConverter prjConverter)
        {
            // Transform vertices
            for (int index = 0; index < _lineStrings.Count; index++)
            {
                // Stops at the first line string that reports failure; false is returned and the
                // bounds update below is not reached.
                if (!_lineStrings[index].ProjectAnUpdate(prjConverter)) return false;
            }

            // Update bounds
            this.UpdateBounds();

            return true;
        }

        /// <summary>
        /// Transforms the vertices of this geometry to
        /// a discrete image.
        /// </summary>
        /// <param name="discreteImageInfo">Image info.</param>
        /// <param name="precise">Do a precise transform.</param>
        public override void TransformToDiscreteImage(DiscreteImageInfo discreteImageInfo, bool precise)
        {
            // Transform vertices
            for (int index = 0; index < _lineStrings.Count; index++)
            {
                _lineStrings[index].TransformToDiscreteImage(discreteImageInfo, precise);
            }
        }


        #endregion

        #endregion



        #region Implementation of ICloneable Interface

        /// <summary>
        /// Returns a copy of this object.
        /// </summary>
        public override object Clone()
        {
            // Create a clone of this
            List<LineString> newGeometry = new List<LineString>();

            foreach (IGeometry geometry in _lineStrings)
            {
                // Entries that do not implement ICloneable are left out of the copy.
                if (geometry is System.ICloneable)
                {
                    object myGeometry = ((System.ICloneable)(geometry)).Clone();
                    // Each clone must be a LineString or the cast throws.
                    newGeometry.Add((LineString)(myGeometry));
                }
            }

            // The copy keeps this FID; its bounds come from the cloned parts.
            MultiLineString returnGeometry = new MultiLineString(newGeometry, this.FID);

            // Return the new geometry
            return returnGeometry;
        }

        #endregion

    }
}

using System;
using Mivolor.Controls.Geometries;

namespace Mivolor.Controls
{
    /// <summary>
    /// Arguments for the DrawLineString, which can be checked for an instance of an Feature.
    /// </summary>
    public class DrawLineStringEventArgs : EventArgs {
        private Feature _feature;
        private Point _lastPoint;
        private bool _isFinalPoint;
        /// <summary>
        /// Raised while a line string is drawn; the feature holds the points so far and lastPoint
        /// is the one just added.
        /// </summary>
        public DrawLineStringEventArgs(Feature feature, Point lastPoint, bool isFinalPoint) { 
            this._feature = feature;
            this._lastPoint = lastPoint;
            this._isFinalPoint = isFinalPoint;
        }

        /// <summary>
        /// Gets the feature.
        /// </summary>
        /// <value>The feature.</value>
        public Feature Feature { get { return this._feature; } }
        
        /// <summary>
        /// Gets the last point added to the feature. This needs to be removed if we don't use the feature anymore.
        /// If FinalPoint is not set, this point will have to make another nice point in the while drawing the feature.
        /// </summary>
        /// <value>The last point.</value>
        public Point LastPoint { get { return this._lastPoint; } }
        
        /// <summary>
        /// Gets a value indicating whether this instance is final point.
        /// </summary>
        /// <value>
        /// 	<c>true</c> if instance is final point; otherwise, <c>false</c>.
        /// </value>
        public bool IsFinalPoint { get { return this._isFinalPoint; } set { this._isFinalPoint = value; } }
    }
}

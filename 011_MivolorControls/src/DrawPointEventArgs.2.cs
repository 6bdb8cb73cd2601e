using System;
using Mivolor.Controls.Geometries;

namespace Mivolor.Controls
{
    /// <summary>
    /// This event is created when a new point is drawn on the map
    /// </summary>
    public class DrawPointEventArgs : EventArgs
    {
        private Feature _feature;
        private Point _point;

        /// <summary>
        /// Both values are stored as given, without null checks, and cannot be changed afterwards.
        /// </summary>
        public DrawPointEventArgs( Feature feature,Point point)
        {
            this._feature = feature;
            this._point = point;
        }

        /// <summary>
        /// The feature associated with the drawn point
        /// </summary>
        public Feature Feature
        {
            get { return _feature; }
        }

        /// <summary>
        /// The drawn point
        /// </summary>
        public Point Point
        {
            get { return _point; }
        }
    }
}

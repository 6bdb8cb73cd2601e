using System;
using Mivolor.Controls.Geometries;

namespace Mivolor.Controls
{
    public class DrawPointEventArgs : EventArgs
    {
        private Feature _feature;
        private Geometries.Point _point;

        /// <summary>
        /// Both references are stored as given, with no null check and no copy.
        /// </summary>
        public DrawPointEventArgs(Feature feature, Geometries.Point point)
        {
            _feature = feature;
            _point = point;
        }

        /// <summary>
        /// Get the currently drawn feature
        /// </summary>
        public Feature Feature
        {
            get { return _feature; }
        }

        /// <summary>
        /// Get the currently drawn point
        /// </summary>
        public Geometries.Point Point
        {
            get { return _point; }
        }
    }
}

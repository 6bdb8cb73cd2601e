using System;

namespace Mivolor.Controls
{
    /// <summary>
    /// The notification event args concerning the edit vertex event.
    /// </summary>
    public class EditVertexEventArgs : EventArgs
    {
        /// <summary>
        /// The feature whose vertex or position was just edited. It is handed to handlers as given.
        /// </summary>
        private Feature _feature;

        /// <summary>
        /// The constructor of EditVertexEventArgs.
        /// </summary>
        /// <param name="feature">The target feature.</param>
        public EditVertexEventArgs(Feature feature)
        {
            _feature = feature;
        }

        /// <summary>
        /// The feature being handled by EditVertex tool.
        /// </summary>
        public Feature Feature
        {
            get
            {
                return _feature;
            }
        }
    }
}

using System;

namespace Mivolor.Controls
{
    /// <summary>
    /// Provides the feature associated with a feature edit event.
    /// </summary>
    public class EditFeatureEventArgs : EventArgs
    {
        /// <summary>
        /// Holds the feature reference as given; a null feature is accepted without a check.
        /// </summary>
        private Feature _feature;
        /// <summary>
        /// Creates a new instance of an EditFeatureEventArgs object
        /// </summary>
        public EditFeatureEventArgs(Feature feature)
            : base()
        {
            this._feature = feature;
        }
        /// <summary>
        /// Gets the feature associated with this edit.
        /// </summary>
        public Feature Feature
        {
            get
            {
                return this._feature;
            }
        }
    }
}

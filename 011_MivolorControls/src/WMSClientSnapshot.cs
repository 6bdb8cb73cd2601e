using System;

namespace Mivolor.Controls
{
    /// <summary>
    /// Represents a snapshot of a WMSClient HTTP request.
    /// </summary>
    [Serializable()]
    public class WMSClientSnapshot
    {
        /// <summary>
        /// The array is stored and returned as passed, so the caller and the snapshot share it;
        /// later element changes show through Bounds.
        /// </summary>
        private double[] _bounds;
        private String _onlineResource;
        private String _crs;
        private String _version;
        private String _resourceType;

        /// <summary>
        /// Instantiates a new snapshot.
        /// </summary>
        public WMSClientSnapshot()
        {
        }

        /// <summary>
        /// Instantiates a new snapshot with the given request parameters.
        /// </summary>
        public WMSClientSnapshot(double[] bounds, String onlineResource, String onlineResourceType, String crs, String version)
        {
            // Values are stored unchecked, and the parameterless constructor leaves every field
            // null.
            _bounds = bounds;
            _onlineResource = onlineResource;
            _resourceType = onlineResourceType;
            _crs = crs;
            _version = version;
        }

        /// <summary>
        /// Gets the [minLat, minLong, maxLat, maxLong] bounds.
        /// </summary>
        public double[] Bounds
        {
            get
            {
                return _bounds;
            }
        }

        /// <summary>
        /// Gets the WMS OnlineResource formatted for HTTP request.
        /// </summary>
        public String OnlineResource
        {
            get
            {
                return _onlineResource;
            }
        }

        /// <summary>
        /// Gets the type of the WMS OnlineResource.
        /// </summary>
        public String ResourceType
        {
            get
            {
                return _resourceType;
            }
        }

        /// <summary>
        /// Gets the projection definition to use in the WMS request.
        /// </summary>
        public String CRS
        {
            get
            {
                return _crs;
            }
        }

        /// <summary>
        /// Gets the WMS version to use in the the WMS request.
        /// </summary>
        public string Version
        {
            get
            {
                return _version;
            }
        }
    }
}

using Mivolor.Controls.Controls.Layers.WFS.Exceptions;
using System.Xml.Serialization;

namespace Mivolor.Controls.Controls.Layers.WFS.Capabilities
{
    /// <summary>
    /// Represents a rectangular geographic area, defined by the lower and upper coordinates
    /// in an unspecified spatial reference system.
    /// </summary>    
    public class LatLonBoundingBox: BoundingBox
    {
        /// <summary>
        /// The name of the XML element that contains information about the bounding box
        /// associated with the map, which uses the WGS84 lat lon.
        /// </summary>
        public new const string XmlName = "WGS84BoundingBox";

        /// <summary>
        /// Constructs an empty bounding box, with all values set to NaN.
        /// </summary>
        public LatLonBoundingBox() {}

        /// <summary>
        /// Hides the base ReadFrom so the returned box is typed as LatLonBoundingBox and the error
        /// message uses the WGS84 element name.
        /// </summary>
        public new static LatLonBoundingBox ReadFrom(WfsXmlReader reader) {
            // The cast always succeeds because the instance passed in is the one returned.
            return BoundingBox.ReadFrom(reader, new LatLonBoundingBox(), LatLonBoundingBox.XmlName) as LatLonBoundingBox;
        }
    }
}

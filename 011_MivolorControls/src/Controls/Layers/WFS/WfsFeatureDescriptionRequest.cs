/*
 * Builds the key-value query string for a DescribeFeatureType request. The constructor fixes the
 * service and operation, and the optional version and type names are appended only when set.
 */
using System;
using Mivolor.Controls.Controls.Layers.WFS.Capabilities;
using System.Text;

namespace Mivolor.Controls.Controls.Layers.WFS
{
    public class WfsFeatureDescriptionRequest : WfsRequest
    {
        public string typenames;

        public WfsFeatureDescriptionRequest()
        {
            OperationName = OperationName.DescribeFeatureType;
            ServiceType = ServiceType.WFS;
        }

        public WfsFeatureDescriptionRequest(string _typenames, string _version)
            : this()
        {
            typenames = _typenames;
            Version = _version;
        }

        /// <summary>
        /// Values are appended exactly as stored. For example, Version "2.0.0" with empty typenames
        /// gives SERVICE=…&amp;REQUEST=…&amp;VERSION=2.0.0, with no TYPENAMES pair.
        /// </summary>
        public override string ToUrlEncodedString()
        {
            StringBuilder sb = new StringBuilder();
            sb.AppendFormat("SERVICE={0}&REQUEST={1}", ServiceType, OperationName);
            if (!String.IsNullOrEmpty(Version)) sb.Append("&VERSION=" + Version);
            if (!String.IsNullOrEmpty(typenames)) sb.Append("&TYPENAMES=" + typenames);
            return sb.ToString();
        }
    }
}

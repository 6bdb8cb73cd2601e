/*
 * Builds the key-value query string for a WFS DescribeFeatureType request. The constructor sets
 * the operation and service, and ToUrlEncodedString renders them with the optional version and
 * type names.
 */
using System;
using System.Text;

namespace Fentafen.Mivolor.Layers.WFS
{
    public class WfsFeatureDescriptionRequest : WfsRequest
    {
        public string typenames;
        public WfsFeatureDescriptionRequest()
        {
            // The operation and service are fixed here, so both constructors always describe a
            // DescribeFeatureType request.
            this.OperationName =Layers.WFS.Capabilities.OperationName.DescribeFeatureType;
            this.ServiceType = Layers.WFS.ServiceType.WFS;
        }
        public WfsFeatureDescriptionRequest(string _typenames, string _version)
            : this()
        {
            this.typenames = _typenames;
            this.Version = _version;
        }

        public override string ToUrlEncodedString()
        {
            StringBuilder builder = new StringBuilder();
            // Enum values are written using their ToString names. VERSION and TYPENAMES are left
            // out when null or empty and are otherwise appended as given, without escaping, so the
            // caller must pass values already fit for a query string.
            builder.AppendFormat("SERVICE={0}&REQUEST={1}", this.ServiceType, this.OperationName);
            if (!string.IsNullOrEmpty(this.Version))
            {
                builder.Append("&VERSION=" + this.Version);
            }
            if (!string.IsNullOrEmpty(this.typenames))
            {
                builder.Append("&TYPENAMES=" + this.typenames);
            }
            return builder.ToString();
        }
    }
}

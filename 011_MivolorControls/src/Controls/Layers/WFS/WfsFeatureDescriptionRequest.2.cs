using System.Text;

namespace Mivolor.Controls.Controls.Layers.WFS
{
    /// <summary>
    /// Class representing a request for a DescribeFeatureType response from an WFS server.
    /// </summary>
    public class WfsFeatureDescriptionRequest : WfsRequest
    {
        /// <summary>
        /// Appended verbatim as TYPENAMES; callers must pass an already encoded, comma separated
        /// list if several types are wanted.
        /// </summary>
        public string typenames;
        /// <summary>
        /// Constructs a request for a WFS server DescribeFeatureType response.
        /// </summary>
		public WfsFeatureDescriptionRequest() 
            : base()
        {
            OperationName = Capabilities.OperationName.DescribeFeatureType;
            ServiceType = ServiceType.WFS;
        }

        public WfsFeatureDescriptionRequest(string _typenames, string _version)
            : this()
        {
            typenames = _typenames;
            Version = _version;
        }

        /// <summary>
        /// Rebuilds the base prefix itself instead of calling the base method, so a change to the
        /// base format must be repeated here.
        /// </summary>
        public override string ToUrlEncodedString(){
            StringBuilder sb = new StringBuilder();
            sb.AppendFormat("SERVICE={0}&REQUEST={1}",ServiceType,OperationName);
            if (!string.IsNullOrEmpty(Version))
            {
                sb.Append("&VERSION=" + Version);
            }
            // TYPENAMES is omitted when empty, which asks the server to describe every feature
            // type.
            if (!string.IsNullOrEmpty(typenames))
            {
                sb.Append("&TYPENAMES="+typenames);
            }
            return sb.ToString();
        }

    }
}

using System;
using System.Text;
using Mivolor.Controls.Controls.Layers.WFS.Capabilities;

namespace Mivolor.Controls.Controls.Layers.WFS
{
    /// <summary>
    /// Base class for creating a request to a WFS or CSW server.
    /// </summary>
    public abstract class WfsRequest 
    {
        /// <summary>
        /// ServiceType and OperationName are written into the query string by their enum names, so
        /// renaming an enum member changes the request sent to the server.
        /// </summary>
        private ServiceType _serviceType;
        /// <summary>
        /// Gets or sets the service type the request should be sent to.
        /// </summary>
        public ServiceType ServiceType {
            get {return _serviceType;}
            protected set{_serviceType = value;}
        }

        /// <summary>
        /// Defaults to GetCapabilities, so a subclass that never sets the operation still produces
        /// a capabilities request.
        /// </summary>
        private OperationName _operationName = OperationName.GetCapabilities;
        /// <summary>
        /// Gets the operation the request represents.
        /// </summary>
        public OperationName OperationName {
            get { return _operationName; }
            protected set { _operationName = value; }
        }

        /// <summary>
        /// Format version to be requested.
        /// </summary>
        public string Version =  "";

        /// <summary>
        /// Returns the URL encoded representation of the request.
        /// </summary>
        /// <returns></returns>
        public virtual string ToUrlEncodedString() {
            StringBuilder sb = new StringBuilder();
            sb.AppendFormat("SERVICE={0}&REQUEST={1}", _serviceType, _operationName);
            // An empty or null version leaves the VERSION parameter out entirely, letting the
            // server pick its own default.
            if (!String.IsNullOrEmpty(Version))  {
                // The version is appended without URL encoding, so it must already be a query-safe
                // token.
                sb.Append("&VERSION="+ Version);       
            }
            return sb.ToString();
        }

    }
}

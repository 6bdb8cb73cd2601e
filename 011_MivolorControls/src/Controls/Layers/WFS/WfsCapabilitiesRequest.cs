using System.Text;
using Mivolor.Controls.Controls.Layers.WFS.Capabilities;

namespace Mivolor.Controls.Controls.Layers.WFS
{
    //on:http://schemas.opengis.net/wfs/1.0.0/OGC-WFS-1_0_0-Basic.xsd
    //WFS GetCapabilities request
    //srs=EPSG:32635
    //t=&SERVICE=WFS&VERSION=1.0.0&REQUEST=GetCapabilities&
    //Specifies the service to which this request is addressed to.
    //SERVICE=WFS
    //Required parameter. Address request to a WFS server.
    //VERSION=1.1.0 
    //Optional parameter to specify the application-level version of the service metadata. 
    //An InvalidParameterValue exception shall be generated if there is no version of the service metadata document that matches the VERSION value.

    //REQUEST
    //Required parameter requesting the operation to be performed. For GetCapabilities operations it shall be GetCapabilities.
    public class WfsCapabilitiesRequest : WfsRequest
    {

        public WfsCapabilitiesRequest(ServiceType serviceType)
        {
            ServiceType = serviceType;
            // The operation is fixed to GetCapabilities; only the service type comes from the
            // caller.
            OperationName = OperationName.GetCapabilities;
            // Empty defaults mean ToUrlEncodedString adds neither FORMAT nor UPDATESEQUENCE until
            // a caller sets them.
            Format = string.Empty;
            UpdateSequence = string.Empty;
        }

        //&FORMAT=XML &UPDATESEQUENCE=2607935483
        public string Format { get; set; }
        public string UpdateSequence { get; set; }

        public override string ToUrlEncodedString()
        {
            var url = new StringBuilder();
            url.AppendFormat(base.ToUrlEncodedString());
            // Optional parameters follow the base query, FORMAT before UPDATESEQUENCE. Values are
            // appended as given, without escaping.
            if (!string.IsNullOrEmpty(Format))
            {
                url.Append("&FORMAT=" + Format);
            }
            if (!string.IsNullOrEmpty(UpdateSequence))
            {
                url.Append("&UPDATESEQUENCE=" + UpdateSequence);
            }
            return url.ToString();
        }
    }
}

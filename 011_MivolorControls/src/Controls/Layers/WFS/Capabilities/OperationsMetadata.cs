using System;
using System.Collections.Generic;
using System.Xml;
using Mivolor.Controls.Controls.Layers.WFS.Exceptions;

namespace Mivolor.Controls.Controls.Layers.WFS.Capabilities
{
    /// <summary>
    /// Describes the supported operations this web feature service implements.
    /// 
    /// The &lt;OperationsMetadata&gt; element.
    /// 
    /// 7.2.4.5 The OperationsMetadata element contains two elements:
    /// * One or more &lt;Operation&gt; elements that describe the server 
    /// capabilities for each WFS operation implemented by this server, 
    /// and 
    /// * Zero or more &lt;Parameter&gt; elements that describe parameters 
    /// that apply to this server. 
    /// This OperationsMetadata element describes the server capabilities 
    /// by stating which operations the server implements, and what 
    /// parameters it requires in those operation requests. 
    /// An implementation may, where it makes sense, also include 
    /// general parameters that are not part of an operation request as 
    /// part of the operations metadata.
    /// Source: http://schemas.opengis.net/wfs/1.1.0/wfs.xsd
    /// </summary>
    public class OperationsMetadata
    {
        /// <summary>
        /// Contains the name of the XSD and XML element in which this 
        /// structure is represented in a WFS GetCapabilities Document.
        /// </summary>
        public const string XmlName = "OperationsMetadata";

        /// <summary>
        /// A generic collection (list) that can be called to find out what 
        /// operations this Web Feature Service offers, how each of them can 
        /// be called, and what parameters may or will have to be included to 
        /// call each operation.
        /// </summary>
        public List<Operation> Operations = new List<Operation>();

        /// <summary>
        /// Constructor for creating an object of type OperationsMetadata, 
        /// which is a list of Operation objects. 
        /// 
        /// WFS server capability metadata enable a client to establish 
        /// certain capabilities of a particular WFS instance.
        /// </summary>
        public OperationsMetadata() { }

        /// <summary>
        /// Creates an OperationsMetadata object from the given  
        /// XmlReader object.
        /// </summary>
        /// <param name="reader">
        /// reader: An XML Reader (WfsXmlReader) pointing to the 
        /// OperationsMetadata element.</param>
        public static OperationsMetadata ReadFrom(WfsXmlReader reader)
        {
            // Any failure other than OgcConnectorException is wrapped in one naming this element,
            // so callers see only that exception type.
            try
            {
                OperationsMetadata o = new OperationsMetadata();
                // A self-closing element has no children and no end tag, so reading on would run
                // past it looking for the closing element.
                if (reader.IsEmptyElement)
                {
                    return o;
                }
                // Moves off the start tag; the loop then runs until the matching end tag, matched
                // by a suffix so that any namespace prefix is accepted.
                reader.Read();
                // while loop begin
                while (!(reader.NodeType == XmlNodeType.EndElement
                        && reader.Name.EndsWith(XmlName)))
                {
                    if (reader.NodeType == XmlNodeType.Element)
                    {
                        // If no attributes are present this is usually a top 
                        // level element which can be skipped.
                        OperationName on = OperationName.Unknown;
                        // The first attribute, whichever it is, is taken as the operation name; an
                        // element without attributes stays Unknown.
                        if (reader.HasAttributes)
                        {
                            on = o.getOperationName(reader.GetAttribute(0));
                        }
                        
                        // Only elements whose name ends with Operation are parsed; Parameter and
                        // other elements are stepped over one node at a time.
                        if (reader.Name.EndsWith("Operation"))
                        {
                            // Begin: Operation element
                            o.Operations.Add(Operation.ReadFrom(reader, on));
                            // End: Operation element
                        }
                    }
                    // Each pass advances by one node, so Operation.ReadFrom must leave the reader
                    // on a node from which this advance continues correctly.
                    reader.Read();
                } // while loop end
                return o;
            }
            catch (Exception e)
            {
                if (e is OgcConnectorException)
                {
                    throw e;
                }
                throw new OgcConnectorException(string.Format(
                    "Could not read {0} element.", XmlName), e);
            }
        } // End: ReadFrom(WfsXmlReader reader)

        /// <summary>
        /// Matching is exact and case-sensitive; any other name, or a null, gives Unknown.
        /// </summary>
        public OperationName getOperationName(string operationName)
        {
            OperationName on = OperationName.Unknown;
            switch (operationName)
            {
                case "DescribeFeatureType": 
                    on = OperationName.DescribeFeatureType;
                    break;
                case "GetCapabilities": 
                    on = OperationName.GetCapabilities;
                    break;
                case "GetFeature": 
                    on = OperationName.GetFeature;
                    break;
                case "LockFeature": 
                    on = OperationName.LockFeature;
                    break;
                case "GetFeatureWithLock": 
                    on = OperationName.GetFeatureWithLock;
                    break;
                case "Transaction": 
                    on = OperationName.Transaction;
                    break;
                case "DescribeLayer":
                    on = OperationName.DescribeLayer;
                    break;
                case "GetFeatureInfo":
                    on = OperationName.GetFeatureInfo;
                    break;
                case "GetLegendGraphic":
                    on = OperationName.GetLegendGraphic;
                    break;
                case "GetMap":
                    on = OperationName.GetMap;
                    break;
                default:
                    on = OperationName.Unknown;
                    break;
            }
            return on;
        }

    } // End: OperationsMetadata class
}

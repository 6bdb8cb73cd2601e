/*
 * Parses the OperationsMetadata element of a WFS capabilities document into a list of Operation
 * objects. ReadFrom expects the reader on the opening element and reads forward until the matching
 * end element. For each child element whose name ends with "Operation", it maps the element's
 * first attribute to an OperationName through getOperationName and passes the reader to
 * Operation.ReadFrom. Any failure other than an OgcConnectorException is wrapped in one that names
 * the element.
 */
using Fentafen.Mivolor.Layers.WFS.Exceptions;
using System;
using System.Collections.Generic;

namespace Fentafen.Mivolor.Layers.WFS.Capabilities
{
    /// <summary>
    /// Summary description for OperationsMetadata.
    /// </summary>
    public class OperationsMetadata
    {
        public const string XmlName = "OperationsMetadata";

        public List<Operation> Operations = new List<Operation>();

        public static OperationsMetadata ReadFrom(WfsXmlReader reader)
        {

            try
            {
                OperationsMetadata operationsMetadata = new OperationsMetadata();
                // A self-closing element yields an empty list and leaves the reader where it was.
                if (reader.IsEmptyElement) return operationsMetadata;

                reader.Read(); // Read down
                // The loop stops only at an end element whose name ends with "OperationsMetadata",
                // so a prefixed name such as "ows:OperationsMetadata" also matches, while the end
                // tags of nested elements are passed over.
                while (reader.NodeType != System.Xml.XmlNodeType.EndElement || !reader.Name.EndsWith(XmlName))
                {
                    if (reader.NodeType == System.Xml.XmlNodeType.Element)
                    {
                        OperationName operationName = OperationName.Unknown;

                        if (reader.HasAttributes)
                        {
                            // The attribute at index 0 is used whatever its name; an element with
                            // no attributes keeps Unknown. The value is computed for every element
                            // but used only when the element turns out to be an Operation.
                            operationName = operationsMetadata.getOperationName(reader.GetAttribute(0));
                        }

                        if (reader.Name.EndsWith("Operation"))
                        {

                            // Operation.ReadFrom receives the reader on the Operation start
                            // element, and the Read below continues from wherever it leaves the
                            // reader.
                            operationsMetadata.Operations.Add(Operation.ReadFrom(reader, operationName));
                        }

                    }
                    reader.Read();
                }

                return operationsMetadata;

            }
            catch (Exception ex)
            {
                // Exceptions already of the connector type pass through unwrapped, so a failure
                // inside Operation.ReadFrom is not wrapped twice.
                if (ex is OgcConnectorException) throw ex;

                throw new OgcConnectorException(
                    string.Format("Could not read {0} element.", XmlName),
                    ex
                );
            }
        }

        /// <summary>
        /// Match is exact and case-sensitive: "GetFeature" gives GetFeature, but "getfeature", an
        /// unlisted name or null falls to default and gives Unknown. WMS names such as GetMap and
        /// GetLegendGraphic are recognised too.
        /// </summary>
        public OperationName getOperationName(string operationName)
        {
            OperationName op = OperationName.Unknown;
            switch (operationName)
            {
                case "DescribeFeatureType":
                    op = OperationName.DescribeFeatureType;
                    break;

                case "GetCapabilities":
                    op = OperationName.GetCapabilities;
                    break;

                case "GetFeature":
                    op = OperationName.GetFeature;
                    break;

                case "LockFeature":
                    op = OperationName.LockFeature;
                    break;

                case "GetFeatureWithLock":
                    op = OperationName.GetFeatureWithLock;
                    break;

                case "Transaction":
                    op = OperationName.Transaction;
                    break;

                case "DescribeLayer":
                    op = OperationName.DescribeLayer;
                    break;

                case "GetFeatureInfo":
                    op = OperationName.GetFeatureInfo;
                    break;

                case "GetLegendGraphic":
                    op = OperationName.GetLegendGraphic;
                    break;

                case "GetMap":
                    op = OperationName.GetMap;
                    break;

                default:
                    op = OperationName.Unknown;
                    break;
            }
            return op;
        }
    }
}

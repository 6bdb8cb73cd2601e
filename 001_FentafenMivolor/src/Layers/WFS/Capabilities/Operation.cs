/*
 * Reads one WFS capabilities Operation element into an object holding its parameters, its DCP
 * description and its formats. ReadFrom walks the reader node by node until the closing Operation
 * tag. It hands child Parameter and DCP elements to those types' own ReadFrom methods and skips
 * other nodes. Errors come out as OgcConnectorException. HttpGetOnlineResource and
 * HttpPostOnlineResource then pull the GET and POST endpoints out of the parsed DCP data.
 */
using System;
using System.Collections.Generic;
using Mivolor.Controls.Controls.Layers.WFS.Exceptions;
using System.Xml;

namespace Mivolor.Controls.Controls.Layers.WFS.Capabilities
{
    /// <summary>
    /// Represents the operation
    /// </summary>
    public class Operation
    {
        /// <summary>
        /// Filled by ReadResultFormat with element names, not text content.
        /// </summary>
        public List<String> Formats = new List<string>();

        /// <summary>
        /// Null until a DCP child is read; if there are several, the last one wins.
        /// </summary>
        public DcpType DcpType;

        /// <summary>
        /// Appended in document order; duplicates are kept.
        /// </summary>
        public List<Parameter> Parameters = new List<Parameter>();
        
        public String SchemaDescriptionLanguage;
        
        private OperationName _operationName;

       
        public Operation(OperationName operationName)
        {
            _operationName = operationName;
        }

        /// <summary>
        /// The reader must sit on the Operation start tag. For a non-empty element, reading stops
        /// on the closing tag whose name ends in "Operation". Names are matched by suffix, so
        /// namespace prefixes such as "ows:" are accepted. An empty element yields an Operation
        /// with no parameters and a null DcpType.
        /// </summary>
        public static Operation ReadFrom(WfsXmlReader reader, OperationName operationName)
        {

            const string elementName = "Operation";

            try
            {
                Operation operation = new Operation(operationName);

                // If this is not an empty element...
                if (!reader.IsEmptyElement)
                {
                    reader.Read();
                    while (reader.NodeType != XmlNodeType.EndElement || !reader.Name.EndsWith(elementName))
                    {
                        if (reader.NodeType == XmlNodeType.Element)
                        {
                            if (reader.Name.EndsWith("Parameter"))
                            {
                                Parameter parameter = Parameter.ReadFrom(reader);
                                operation.Parameters.Add(parameter);
                            }
                            else if (reader.Name.EndsWith("DCP"))
                            {

                                operation.DcpType = DcpType.ReadFrom(reader);
                            }

                        }
                       
                        
                        // Advances one node at a time, so unrecognised elements are walked into
                        // rather than skipped as a whole, and a nested element ending in
                        // "Parameter" or "DCP" is also picked up.
                        reader.Read();
                        
                    }
                }

                return operation;
            }
            catch (Exception ex)
            {
                // Connector exceptions from nested readers pass through unchanged; any other error
                // is wrapped with the element name.
                if (ex is OgcConnectorException) throw ex;

                throw new OgcConnectorException(
                    String.Format(
                        "Could not read {0} element.", elementName), ex);
            }
        }

        /// <summary>
        /// Gets the operation name
        /// </summary>
        public OperationName OperationName
        {
            get { return _operationName; }
        }

        /// <summary>
        /// Gets the HTTP GET method online resource
        /// </summary>
        /// <returns>Null if there is no HTTP Get method online resource</returns>
        public String HttpGetOnlineResource
        {
            get
            {
                // Each link in the chain is checked for null, so a missing DCP, a missing HTTP
                // block or no GET entry all give null.
                if (DcpType != null && DcpType.Http != null && DcpType.Http.Methods.ContainsKey(MethodName.Get))
                {
                    return DcpType.Http.Methods[MethodName.Get].OnlineResource;
                }

                return null;
            }
        }

        /// <summary>
        /// Gets the HTTP POST method online resource
        /// </summary>
        /// <returns>Null if there is no HTTP POST method online resource</returns>
        public String HttpPostOnlineResource
        {
            get
            {
                if (DcpType != null && DcpType.Http != null && DcpType.Http.Methods.ContainsKey(MethodName.Post))
                {
                    return DcpType.Http.Methods[MethodName.Post].OnlineResource;
                }

                return null;
            }
        }

        // Read the SchemaDescriptionLanguage element.
        private static void ReadSchemaDescriptionLanguage(
           WfsXmlReader reader, Operation operation)
        {
            try
            {
                // If this is not an empty element...
                if (!reader.IsEmptyElement)
                {
                    reader.Read();
                    while (reader.NodeType != XmlNodeType.EndElement || !reader.Name.EndsWith("SchemaDescriptionLanguage"))
                    {
                        if (reader.NodeType == XmlNodeType.Element)
                        {
                            // Stores the name of the child element; with several children, only
                            // the last name is kept.
                            operation.SchemaDescriptionLanguage = reader.Name;

                        }

                        reader.Read();
                       
                    }

                }
            }
            catch (Exception ex)
            {
                // Any failure is wrapped, including an OgcConnectorException, unlike ReadFrom,
                // which rethrows those.
                throw new OgcConnectorException(
                    "Could not read SchemaDescriptionLanguage element.", ex);
            }
        }

        // Read the ResultFormat element.
        private static void ReadResultFormat(WfsXmlReader reader, Operation operation)
        {
            try
            {
                // If this is not an empty element...
                if (!reader.IsEmptyElement)
                {
                    reader.Read();

                    while (reader.NodeType != XmlNodeType.EndElement || !reader.Name.EndsWith("ResultFormat"))
                    {
                        if (reader.NodeType == XmlNodeType.Element)
                        {
                            // Each child element's name counts as one format.
                            operation.Formats.Add(reader.Name);
                        }

                        reader.Read();
                    }
                }
            }
            catch (Exception ex)
            {
                throw new OgcConnectorException(
                    "Could not read ResultFormat element.", ex);
            }
        }
    }
}

/*
 * Reads a DCP element of a WFS capabilities document into a DcpType whose Http property holds the
 * parsed HTTP child, or stays null when the element is empty or has none. Errors other than
 * OgcConnectorException are wrapped in one that names the element.
 */
using System;
using System.Xml;
using Mivolor.Controls.Controls.Layers.WFS.Exceptions;

namespace Mivolor.Controls.Controls.Layers.WFS.Capabilities
{
    public class DcpType
    {
        public const string XmlName = "DCP";

        /// <summary>
        /// Initializes a new instance of the DcpType class.
        /// </summary>
        public DcpType()
        {
            Http = null;
        }

        /// <summary>
        /// Initializes a new instance of the DcpType class.
        /// </summary>
        public static DcpType ReadFrom(WfsXmlReader reader)
        {
            try
            {
                DcpType dcpType = new DcpType();
                if (!reader.IsEmptyElement)
                {
                    reader.Read();
                    // Stops at the closing tag whose name ends in DCP, so prefixed forms such as
                    // ows:DCP match too; children other than HTTP are read past without being
                    // parsed.
                    while ((reader.NodeType != XmlNodeType.EndElement) || (!reader.Name.EndsWith(XmlName)))
                    {
                        if (reader.NodeType == XmlNodeType.Element)
                        {
                            if (reader.Name.EndsWith("HTTP"))
                            {
                                dcpType.Http = Http.ReadFrom(reader);
                            }
                        }
                        reader.Read();
                    }
                }
                return dcpType;
            }
            catch (Exception ex)
            {
                if (ex is OgcConnectorException)
                    throw ex;
                throw new OgcConnectorException(String.Format("Could not read {0} element.", XmlName), ex);
            }
        }

        public Http Http
        {
            get;
            set;
        }
    }
}

using System.Collections.Generic;
using System.Xml;
using System;
using Mivolor.Controls.Controls.Layers.WFS.Exceptions;

namespace Mivolor.Controls.Controls.Layers.WFS.Capabilities
{
    /// <summary>
    /// The Parameter class has been added for supporting the WFS 1.0.0 and later according to the WFS specification version 1.0.0 - 3.2.3 WFS Capabilities Document Description.
    /// No support for Min/MaxOccurs is added.
    /// </summary>
    public class Parameter
    {
        public const string XmlName = "Parameter";

        public string Name;

        /// <summary>
        /// Initializes a new instance of the Parameter class.
        /// </summary>
        public static Parameter ReadFrom(WfsXmlReader reader)
        {
            try
            {
                Parameter parameter = new Parameter();
                // The name is taken from the first attribute by position, not by attribute name.
                parameter.Name = reader.GetAttribute(0);

                if (!reader.IsEmptyElement)
                {
                    reader.Read();
                    // Reads until the closing tag whose name ends with "Parameter"; nested
                    // elements that end with "Value" add their text in document order.
                    while ((reader.NodeType != XmlNodeType.EndElement) || (!reader.Name.EndsWith(XmlName)))
                    {
                        if (reader.NodeType == XmlNodeType.Element)
                        {
                            if (reader.Name.EndsWith("Value"))
                            {
                                parameter.values.Add(reader.ReadString());
                            }
                        }
                        reader.Read();
                    }
                }
                return parameter;
            }
            catch (Exception ex)
            {
                if (ex is OgcConnectorException)
                    throw ex;
                // Connector exceptions pass through as they are; any other failure is wrapped with
                // the element name.
                throw new OgcConnectorException(String.Format("Could not read {0} element.", XmlName), ex);
            }
        }

        public List<string> values = new List<string>();
    }
}

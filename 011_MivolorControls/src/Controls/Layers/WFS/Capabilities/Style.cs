using System;
using System.Xml;
using Mivolor.Controls.Controls.Layers.WFS.Exceptions;

namespace Mivolor.Controls.Controls.Layers.WFS.Capabilities
{
    /// <summary>
    /// A style in which a layer can be drawn, and its legend.
    /// </summary>
    public class Style
    {
        public const string XmlName = "Style";

        public string Name;

        public string Title;

        public string Abstract;

        public LegendUrl LegendUrl;

        /// <summary>
        /// Reads one Style element; on return the reader sits on its end tag (or on the element
        /// itself when it is empty).
        /// </summary>
        public static Style ReadFrom(WfsXmlReader reader)
        {
            try
            {
                Style style = new Style();
                if (!reader.IsEmptyElement)
                {
                    reader.Read();
                    while (reader.NodeType != XmlNodeType.EndElement || !reader.Name.EndsWith(XmlName))
                    {
                        if (reader.NodeType == XmlNodeType.Element)
                        {
                            if (reader.Name.EndsWith("Name"))
                                style.Name = reader.ReadString();
                            else if (reader.Name.EndsWith("Title"))
                                style.Title = reader.ReadString();
                            else if (reader.Name.EndsWith("Abstract"))
                                style.Abstract = reader.ReadString();
                            else if (reader.Name.EndsWith(LegendUrl.XmlName))
                                style.LegendUrl = LegendUrl.ReadFrom(reader);
                        }
                        reader.Read();
                    }
                }
                return style;
            }
            catch (Exception ex)
            {
                if (ex is OgcConnectorException) throw ex;
                throw new OgcConnectorException(string.Format("Could not read {0} element.", XmlName), ex);
            }
        }
    }
}

/*
 * Parses a LegendURL capabilities element from a WfsXmlReader into a LegendUrl. The integer width
 * and height come from attributes, and Format and OnlineResource come from child elements.
 * ReadFrom expects the reader on the element's start tag. It returns with the reader on the
 * matching end tag, or on the element itself when that element is empty, and any failure surfaces
 * as an OgcConnectorException.
 */
using System;
using System.Xml;
using Mivolor.Controls.Controls.Layers.WFS.Exceptions;

namespace Mivolor.Controls.Controls.Layers.WFS.Capabilities
{
    /// <summary>
    /// The LegendURL element is here to indicate that there is a legend
    /// graphic available for the layer - actual legends are not provided in this
    /// release of the specification.
    /// In addition, the LegendURL size attributes are also provided
    /// </summary>
    public class LegendUrl
    {
        public const string XmlName = "LegendURL";

        public int Width;

        public int Height;

        public string Format;

        public string OnlineResource;

        public static LegendUrl ReadFrom(WfsXmlReader reader)
        {
            try
            {
                LegendUrl legendUrl = new LegendUrl();

                if (reader.HasAttributes)
                {
                    while (reader.MoveToNextAttribute())
                    {
                        // Attributes with an empty value are skipped, so Width and Height stay 0
                        // when absent or blank; a non-numeric value such as width="20px" makes
                        // Convert.ToInt32 throw, and the catch below wraps that.
                        string val = reader.ReadContentAsString();
                        if (val.Length > 0)
                        {
                            // Matching is by case-sensitive suffix, so a namespace-prefixed
                            // attribute name still matches.
                            if (reader.Name.EndsWith("width"))
                            {
                                legendUrl.Width = Convert.ToInt32(val);                                
                            }
                            else if (reader.Name.EndsWith("height"))
                            {
                                legendUrl.Height = Convert.ToInt32(val);
                            }
                        }                        
                    }
                    // Returns from the last attribute to the element node; without this,
                    // IsEmptyElement below would be tested on an attribute and report false.
                    reader.MoveToElement();
                }

                if (!reader.IsEmptyElement)
                {
                    reader.Read();
                    // Scans child nodes until the closing LegendURL tag; unknown children are
                    // passed over one node at a time by the Read at the bottom of the loop.
                    while (!(reader.NodeType == XmlNodeType.EndElement && reader.Name.EndsWith(XmlName)))
                    {
                        if (reader.NodeType == XmlNodeType.Element)
                        {
                            if (reader.Name.EndsWith("Format"))
                            {
                                legendUrl.Format = reader.ReadString();                            
                            } 
                            else if (reader.Name.EndsWith("OnlineResource"))
                            {                                
                                legendUrl.OnlineResource = reader.ReadOnlineResource();
                            }
                        }
                        reader.Read();
                    }
                }
                return legendUrl;                
            }
            catch (Exception ex)
            {
                // Exceptions already wrapped by a nested reader pass through unchanged instead of
                // being wrapped twice.
                if (ex is OgcConnectorException)
                    throw ex;
                throw new OgcConnectorException(string.Format("Could not read {0} element.", XmlName), ex);
            }                       
        }
    }
}

/*
 * Parses a WFS capabilities Layer element, including nested Layer elements, into public fields.
 * The reader must be positioned on the Layer start element, and parsing stops on that element's
 * end tag, or on the element itself when it is empty. Child elements are recognised by name
 * suffix, so namespace prefixes do not matter, and other nodes are stepped over one at a time.
 */
using System;
using System.Collections.Generic;
using System.Xml;

using Fentafen.Mivolor.Layers.WFS.Exceptions;

namespace Fentafen.Mivolor.Layers.WFS.Capabilities
{
    public class Layer
    {
        #region Public instance members

        public const string XmlName = "Layer";

        public string Abstract;
        public string Name;
        public List<Layer> Layers = new List<Layer>();
        public bool Queryable;
        public List<string> SRS = new List<string>();
        public string Title;

        public BoundingBox BoundingBox;
        public LatLonBoundingBox LatLonBoundingBox;
        public KeywordList KeywordList;
        public Style Style;

        public static Layer ReadFrom(WfsXmlReader reader)
        {
            try
            {
                Layer layer = new Layer();

                // attributes:
                if (reader.HasAttributes)
                {
                    // what's the attribute name?
                    while (reader.MoveToNextAttribute())
                    {
                        // Any attribute whose name ends in "queryable", ignoring case, sets
                        // Queryable; only the value "1" gives true, so "0" or "true" give false
                        // and an empty value leaves it unchanged.
                        string attribValue = reader.ReadContentAsString();
                        // handle the attribute
                        if (attribValue.Length > 0
                            && reader.Name.ToLower().EndsWith("queryable"))
                        {
                            layer.Queryable = (attribValue == "1");
                        }
                    }
                    // Returns from the attribute nodes to the element so the IsEmptyElement test
                    // and Read below act on the Layer element itself.
                    reader.MoveToElement();
                }

                if (!reader.IsEmptyElement)
                {
                    reader.Read();
                    // Stops at the first end tag whose name ends in "Layer"; nested layers consume
                    // their own end tags in the recursive call, so they do not end this loop
                    // early.
                    while (reader.NodeType != XmlNodeType.EndElement
                        || !reader.Name.EndsWith(XmlName))
                    {
                        if (reader.NodeType == XmlNodeType.Element)
                        {
                            if (reader.Name.EndsWith("Abstract"))
                            {
                                layer.Abstract = reader.ReadString();
                            }
                            else if (reader.Name.EndsWith("Name"))
                            {
                                layer.Name = reader.ReadString();
                            }
                            else if (reader.Name.EndsWith("SRS"))
                            {
                                layer.SRS.Add(reader.ReadString());
                            }
                            else if (reader.Name.EndsWith("Title"))
                            {
                                layer.Title = reader.ReadString();
                            }
                            else if (reader.Name.EndsWith("BoundingBox")
                                && !reader.Name.EndsWith("WGS84BoundingBox")
                                && !reader.Name.EndsWith("LatLonBoundingBox"))
                            {
                                // The plain BoundingBox branch excludes the WGS84 and LatLon
                                // variants because they share its suffix; they are matched in the
                                // last branch.
                                layer.BoundingBox = Fentafen.Mivolor.Layers.WFS.BoundingBox.ReadFrom(reader);
                            }
                            else if (reader.Name.EndsWith("KeywordList"))
                            {
                                layer.KeywordList = Capabilities.KeywordList.ReadFrom(reader);
                            }
                            else if (reader.Name.EndsWith(XmlName))
                            {
                                // The recursive read leaves the reader on the child's end tag, or
                                // its empty start tag, which the Read at the bottom of the loop
                                // then passes.
                                layer.Layers.Add(ReadFrom(reader));
                            }
                            else if (reader.Name.EndsWith("Style"))
                            {
                                layer.Style = Capabilities.Style.ReadFrom(reader);
                            }
                            else if (reader.Name.EndsWith("WGS84BoundingBox")
                                || reader.Name.EndsWith("LatLonBoundingBox"))
                            {
                                layer.LatLonBoundingBox = LatLonBoundingBox.ReadFrom(reader);
                            }
                        }
                        reader.Read();
                    }
                }


                return layer;
            }
            catch (Exception e)
            {
                // Connector exceptions from nested reads are rethrown unchanged so they are not
                // wrapped again at each nesting level; any other exception is wrapped with the
                // element name.
                if (e is OgcConnectorException)
                {
                    throw e;
                }
                else
                {
                    throw new OgcConnectorException(
                        string.Format("Could not read {0} element.", XmlName),
                        e);
                }
            }
        }

        #endregion Methods
    }
}

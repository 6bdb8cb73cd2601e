/*
 * Parses one WFS capabilities Layer element into a Layer object, starting with the reader on its
 * start tag. ReadFrom first reads a queryable flag from the attributes. It then walks the child
 * nodes until the closing Layer tag, sends each child element by name suffix to a field or to that
 * type's own ReadFrom, and recurses for nested layers. Any failure comes out as an
 * OgcConnectorException.
 */
using System.Collections.Generic;
using System.Xml;
using Mivolor.Controls.Controls.Layers.WFS.Exceptions;

namespace Mivolor.Controls.Controls.Layers.WFS.Capabilities
{
    /// <summary>
    /// WFS Layer
    /// </summary>
    public class Layer
	{
		public const string XmlName = "Layer";

		public string Abstract;

		public string Name;

		public bool Queryable;

		public string Title;

		public List<string> SRS = new List<string>();

		public BoundingBox BoundingBox;

		public List<Layer> Layers = new List<Layer>();

		public LatLonBoundingBox LatLonBoundingBox;

		public KeywordList KeywordList;

		public Style Style;

		public static Layer ReadFrom(WfsXmlReader reader)
		{
			try
			{
				Layer layer = new Layer();

				if (reader.HasAttributes)
				{
					while (reader.MoveToNextAttribute())
					{
					    string value = reader.ReadContentAsString();
					    // Attribute names are matched by lowercase suffix, so a prefixed name such
					    // as ns:queryable also counts; empty values are skipped.
					    if (value.Length <= 0 ||
					        !reader.Name.ToLower().EndsWith("queryable"))
					    {
					        continue;
					    }

					    // Only the exact value "1" gives true, so "true" gives false, and if
					    // several attributes match, the last one wins.
					    layer.Queryable = value == "1";
					}

					// restore position
					reader.MoveToElement();
				}

				// An empty element such as <Layer/> has no children and no end tag, so reading on
				// would run into the siblings.
				if (!reader.IsEmptyElement)
				{
					reader.Read(); // read first child element
					while (reader.NodeType != XmlNodeType.EndElement ||
						!reader.Name.EndsWith(XmlName)) // until meets close tag
					{
						if (reader.NodeType == XmlNodeType.Element)
						{
							// EndsWith lets namespace prefixes through, so order matters:
							// the "BoundingBox" test leaves out the WGS84 and LatLon boxes, and any
							// name ending in "Layer" is read as a child layer.
							if (reader.Name.EndsWith("Abstract"))
								layer.Abstract = reader.ReadString();
							else if (reader.Name.EndsWith("Name"))
								layer.Name = reader.ReadString();
							else if (reader.Name.EndsWith("SRS"))
								layer.SRS.Add(reader.ReadString());
							else if (reader.Name.EndsWith("Title"))
								layer.Title = reader.ReadString();
							else if (reader.Name.EndsWith("BoundingBox") && !reader.Name.EndsWith("WGS84BoundingBox") && !reader.Name.EndsWith("LatLonBoundingBox"))
								layer.BoundingBox = BoundingBox.ReadFrom(reader);
							else if (reader.Name.EndsWith("KeywordList"))
								layer.KeywordList = KeywordList.ReadFrom(reader);
							else if (reader.Name.EndsWith(XmlName))
								layer.Layers.Add(ReadFrom(reader));
							else if (reader.Name.EndsWith("Style"))
								layer.Style = Style.ReadFrom(reader);
							else if (reader.Name.EndsWith("WGS84BoundingBox") || reader.Name.EndsWith("LatLonBoundingBox"))
                                layer.LatLonBoundingBox = LatLonBoundingBox.ReadFrom(reader);
						}

						// Nested readers, including the recursive call, return while the reader
						// sits on their own end tag; this Read steps past it, so a nested layer's
						// close tag never ends this loop.
						reader.Read();
					}
				}

				return layer;
			}
			catch (System.Exception ex)
			{
				// Errors that are already connector exceptions, for example from nested readers,
				// pass through without a second wrapper.
				if (ex is OgcConnectorException) throw ex;
				throw new OgcConnectorException(string.Format("Could not read {0} element.", XmlName), ex);
			}
		}
	}
}

/*
 * Parses a KeywordList XML element into a list of strings by advancing the reader through its
 * child nodes up to the matching end element. Each child element whose name ends in Keyword adds
 * its text. Any failure other than OgcConnectorException is wrapped in one that names the element.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using Mivolor.Controls.Controls.Layers.WFS.Exceptions;

namespace Mivolor.Controls.Controls.Layers.WFS.Capabilities
{
	public class KeywordList : List<string>
	{
		#region Public methods

		public const string XmlName = "KeywordList";

		public static KeywordList ReadFrom(WfsXmlReader reader)
		{
			try
			{
				KeywordList keywordList = new KeywordList();

				// An empty element returns an empty list without advancing the reader.
				if (!reader.IsEmptyElement)
				{
					reader.Read();
					// Names are matched by suffix, so a prefixed name such as ows:KeywordList also
					// ends the loop.
					while ((reader.NodeType != XmlNodeType.EndElement) || (!reader.Name.EndsWith(XmlName)))
					{
						if ((reader.NodeType == XmlNodeType.Element) && (reader.Name.EndsWith("Keyword")))
						{
							keywordList.Add(reader.ReadString());
						}
						reader.Read();
					}
				}

				return keywordList;
			}
			catch (Exception ex)
			{
				if (ex is OgcConnectorException)
				{
					throw ex;
				}
				else
				{
					throw new OgcConnectorException(string.Format("Could not read {0} element.", XmlName), ex);
				}
			}
		}
		#endregion
	}
}

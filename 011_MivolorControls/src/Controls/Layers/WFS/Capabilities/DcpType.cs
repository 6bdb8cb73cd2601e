/*
 * Reads a capabilities DCP element into a DcpType whose only data is an optional Http child.
 * ReadFrom is called with the reader on the DCP start tag. It walks sibling and child nodes up to
 * the closing tag and hands each HTTP element to Http.ReadFrom. Failures other than
 * OgcConnectorException are wrapped with the element name.
 */
using System;
using System.Xml;
using Mivolor.Controls.Controls.Layers.WFS.Capabilities;
using Mivolor.Controls.Controls.Layers.WFS.Exceptions;

namespace Mivolor.Controls.Controls.Layers.WFS.Capabilities
{
    public class DcpType
    {
        #region Constants
        public const string XmlName = "DCP";
        #endregion


        public DcpType()
        {
            Http = null;
        }

        public static DcpType ReadFrom(WfsXmlReader reader)
        {
            try
            {
                DcpType dcpType = new DcpType();

                // A self-closing DCP has no end tag to wait for, so the loop is skipped and Http
                // stays null.
                if (!reader.IsEmptyElement)
                {
                    reader.Read();
                    // Names are matched by suffix, so a prefixed closing tag such as ows:DCP also
                    // ends the loop.
                    while (!(reader.NodeType == XmlNodeType.EndElement && reader.Name.EndsWith(XmlName)))
                    {
                        if (reader.NodeType == XmlNodeType.Element && reader.Name.EndsWith("HTTP"))
                        {
                            // If several HTTP elements appear, each overwrites the last, so only
                            // the final one is kept.
                            dcpType.Http = Http.ReadFrom(reader);
                        }
                        reader.Read();
                    }
                }
                return dcpType;
            }
            catch (Exception ex)
            {
                if (ex is OgcConnectorException)
                {
                    throw ex;
                }
                else
                {
                    throw new OgcConnectorException(string.Format("Could not read {0} element.", DcpType.XmlName), ex);
                }
            }
        }

        public Http Http { get; set; }
    }
}

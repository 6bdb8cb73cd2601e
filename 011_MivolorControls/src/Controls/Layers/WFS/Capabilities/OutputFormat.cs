using System.Xml;
using Mivolor.Controls.Controls.Layers.WFS.Exceptions;

namespace Mivolor.Controls.Controls.Layers.WFS.Capabilities
{
    /// <summary>
    /// Indicates a specific format that the remote WFS server
    /// can encode the result into.
    /// </summary>
    public class OutputFormat
    {
        #region Fields

        /// <summary>
        /// The name of the xml element for an OutputFormat.
        /// </summary>
        public const string XmlName = "Format";

        /// <summary>
        /// the possible output format.
        /// </summary>
		public string Format;
        #endregion

        /// <summary>
        /// Reads the next OutputFormat element from the XmlReader.
        /// The reader must be positioned on an Outputformat element.
        /// </summary>
        /// <param name="reader">The XmlReader to read from.</param>
        /// <returns>The OutputFormat element.</returns>
        public static OutputFormat ReadFrom(WfsXmlReader reader)
        {
            try
            {
                var outputFormat = new OutputFormat();
                // An empty element leaves Format null; the reader is not advanced past it.
                if (!reader.IsEmptyElement)
                {
                    reader.Read();
                    // Stops at the closing tag whose name ends with "Format", so prefixed names
                    // like "wfs:Format" also match.
                    while (reader.NodeType != XmlNodeType.EndElement ||
                           !reader.Name.EndsWith(XmlName))
                    {
                        // The first matching start element supplies the value; ReadString leaves
                        // the reader after the text, and the loop exits without consuming the end
                        // tag.
                        if (reader.NodeType == XmlNodeType.Element && reader.Name.EndsWith(XmlName))
                        {
                            outputFormat.Format = reader.ReadString();
                            break;
                        }
                        reader.Read();
                    }
                }
                return outputFormat;
            }
            catch (OgcConnectorException ex)
            {
                // Connector exceptions pass through unwrapped so they are not nested inside
                // another OgcConnectorException.
                throw ex;
            }
            catch (System.Exception ex)
            {
                // Any other failure is wrapped so callers only need to catch
                // OgcConnectorException.
                throw new OgcConnectorException(
                    string.Format("Could not read {0} element.", XmlName), ex);
            }
        }
    }
}

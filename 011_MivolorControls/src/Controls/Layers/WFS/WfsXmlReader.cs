using System.IO;
using System.Xml;
using Mivolor.Controls.Controls.Layers.WFS.Exceptions;

namespace Mivolor.Controls.Controls.Layers.WFS
{
    /// <summary>
    /// Reader of the XML documents that an OGC server returns (capabilities, feature
    /// descriptions). When it meets a ServiceExceptionReport, the server's report is read and
    /// thrown as a WfsServerException.
    /// </summary>
    public class WfsXmlReader : XmlTextReader
    {
        /// <summary>
        /// Reads the document from the stream. Documents referenced by the text (such as a DTD
        /// on the server) are not fetched.
        /// </summary>
        public WfsXmlReader(Stream input)
            : base(input)
        {
            XmlResolver = null;
        }

        /// <summary>
        /// Reads the next node.
        /// </summary>
        /// <exception cref="WfsServerException">The node starts a ServiceExceptionReport.</exception>
        public override bool Read()
        {
            bool read = base.Read();
            if (read && NodeType == XmlNodeType.Element && LocalName == ServiceExceptionReport.XmlName)
            {
                throw new WfsServerException(ServiceExceptionReport.ReadFrom(this));
            }
            return read;
        }

        /// <summary>
        /// Reads the address of an OnlineResource element: its href attribute (xlink:href), or
        /// else the element's text. The reader stays on the element when it is empty, and ends
        /// on its end tag otherwise.
        /// </summary>
        public string ReadOnlineResource()
        {
            if (HasAttributes)
            {
                while (MoveToNextAttribute())
                {
                    if (LocalName == "href")
                    {
                        string href = Value;
                        MoveToElement();
                        return href;
                    }
                }
                MoveToElement();
            }
            return ReadString().Trim();
        }
    }
}

using System.Collections.Generic;
using System.Xml;

namespace Mivolor.Controls.Controls.Layers.WFS.Exceptions
{
    /// <summary>
    /// The error document of an OGC server: one message per ServiceException element.
    /// </summary>
    public class ServiceExceptionReport
    {
        public const string XmlName = "ServiceExceptionReport";

        /// <summary>
        /// The messages, in document order.
        /// </summary>
        public List<string> ServiceExceptions = new List<string>();

        /// <summary>
        /// Reads the report from its start tag to its end tag. A ServiceException with no text
        /// gives its code attribute instead.
        /// </summary>
        public static ServiceExceptionReport ReadFrom(XmlReader reader)
        {
            ServiceExceptionReport report = new ServiceExceptionReport();
            if (reader.IsEmptyElement)
            {
                return report;
            }
            reader.Read();
            while (!(reader.NodeType == XmlNodeType.EndElement && reader.LocalName == XmlName) && !reader.EOF)
            {
                if (reader.NodeType == XmlNodeType.Element && reader.LocalName == "ServiceException")
                {
                    string code = reader.GetAttribute("code");
                    string message = reader.ReadString().Trim();
                    report.ServiceExceptions.Add(message.Length > 0 ? message : code);
                }
                reader.Read();
            }
            return report;
        }
    }
}

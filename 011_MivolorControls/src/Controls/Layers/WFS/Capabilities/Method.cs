using System;
using System.Xml;
using Mivolor.Controls.Controls.Layers.WFS.Exceptions;

namespace Mivolor.Controls.Controls.Layers.WFS.Capabilities
{
    /// <summary>
    /// Defines a method by which an operation may be invoked.
    /// </summary>
    public class Method
    {
        private MethodName _methodName;

        /// <summary>
        /// Returns the Method from the XmlReader.
        /// </summary>
        /// <param name="reader">The XmlReader</param>
        /// <param name="methodName">Name of the method.</param>
        /// <returns>A new instance of Method.</returns>
        /// <exception cref="OgcConnectorException">Throws an OgcConnectorException 
        ///     if the element could not be read.
        /// </exception>
        public static Method ReadFrom(WfsXmlReader reader, MethodName methodName)
        {
            string name = methodName.ToString();

            try
            {
                Method m = new Method(methodName);

                if (!reader.IsEmptyElement)
                {
                    // Step past the start tag so the loop does not see this method's own element
                    // first.
                    reader.Read();
                    // Scan forward until the end tag whose local name ends with this method's name
                    // (for example "Get" or "Post"), so nested elements are skipped rather than
                    // ending the loop early.
                    while (!(reader.NodeType == XmlNodeType.EndElement && reader.LocalName.EndsWith(name)))
                    {
                        // Matches on suffix so prefixed names such as "ows:OnlineResource" are
                        // found; if several appear, the last one read wins.
                        if (reader.NodeType == XmlNodeType.Element && reader.Name.EndsWith("OnlineResource"))
                            m.OnlineResource = reader.ReadOnlineResource();

                        reader.Read();
                    }
                }
                else
                {
                    // An empty element carries the address directly as its first attribute; with
                    // no attributes this throws and is reported as a read failure.
                    m.OnlineResource = reader.GetAttribute(0);
                }

                return m;
            }
            catch (Exception e)
            {
                // Connector errors from nested reads pass through unchanged; any other failure is
                // wrapped with the element name.
                if (e is OgcConnectorException)
                    throw e;
                else
                    throw new OgcConnectorException(string.Format("Could not read {0} element.", name), e);
            }
        }

        /// <summary>
        /// Initializes a new instance of Method.
        /// </summary>
        /// <param name="methodName"></param>
        public Method(MethodName methodName)
        {
            this._methodName = methodName;
        }

        /// <summary>
        /// Gets the method name.
        /// </summary>
        public MethodName MethodName
        {
            get { return _methodName; }
        }

        /// <summary>
        /// Only HTTP-URLs (i.e. URLs starting with "http://"), and URLs for Common Gateway Interface (CGI) programs 
        /// are allowed values for OnlineResource. If the online resource can be requested 
        /// with both the HTTP GET and POST method, two URLs must be provided,
        /// indicated by the Get and Post elements.
        /// </summary>
        public string OnlineResource;
    }
}

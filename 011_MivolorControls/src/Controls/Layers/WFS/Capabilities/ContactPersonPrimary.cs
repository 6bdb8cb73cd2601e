using System;
using System.Xml;
using Mivolor.Controls.Controls.Layers.WFS.Exceptions;

namespace Mivolor.Controls.Controls.Layers.WFS.Capabilities
{
    /// <summary>
    /// Identifies the organisation that deliver the service.
    /// </summary>
    public class ContactPersonPrimary
    {
        /// <summary>
        /// Name of the element in the the XML response.
        /// </summary>
        public const string XmlName = "ContactPersonPrimary";

        /// <summary>
        /// Constructor
        /// </summary>
        public ContactPersonPrimary()
        {
            // Absent child elements leave these as empty strings rather than null.
            ContactPerson = string.Empty;
            ContactOrganization = string.Empty;
        }

        /// <summary>
        /// Reads the elements from the current element in the given reader.
        /// </summary>
        /// <param name="reader">Stream to read.</param>
        /// <returns>Read element.</returns>
        public static ContactPersonPrimary ReadFrom(WfsXmlReader reader)
        {
            try
            {
                ContactPersonPrimary x = new ContactPersonPrimary();

                // A self-closing element has no end tag, so the loop below would never meet its
                // stop condition; reading is skipped and both values stay empty.
                if (!reader.IsEmptyElement)
                {
                    // Read the xml
                    reader.Read();

                    // Stops at this element's own end tag and leaves the reader positioned on it.
                    while (!(reader.NodeType == XmlNodeType.EndElement
                        && reader.Name == XmlName))
                    {
                        if (reader.NodeType == XmlNodeType.Element)
                        {
                            // Unrecognised children are passed over. If a child repeats, the last
                            // one read wins.
                            switch (reader.Name)
                            {
                                case "ContactPerson":
                                    x.ContactPerson = reader.ReadString();
                                    break;
                                case "ContactOrganization":
                                    x.ContactOrganization = reader.ReadString();
                                    break;
                            }
                        }

                        reader.Read();
                    }
                }

                return x;
            }
            catch (Exception ex)
            {
                // An OgcConnectorException from deeper reading is rethrown without being wrapped
                // again. Any other failure is wrapped with the element name.
                if (ex is OgcConnectorException)
                {
                    throw ex;
                }

                throw new OgcConnectorException(string.Format("Could not read {0} element.", XmlName), ex);
            }
        }

        /// <summary>
        /// Optional. The person to contact for information about the server.
        /// </summary>
        public string ContactPerson { get; set; }

        /// <summary>
        /// Optional. The name of the organization that provides the server.
        /// </summary>
        public string ContactOrganization { get; set; }
    }
}

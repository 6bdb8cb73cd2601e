/*
 * Reads the ServiceIdentification capabilities element into a Service by copying the text of known
 * child elements into string properties. KeywordList and ContactInformation are handed to their
 * own ReadFrom methods. Children are recognised by name suffix, so namespace prefixes do not
 * matter, and unrecognised children are skipped. Parsing stops at the end tag whose name ends with
 * ServiceIdentification, and errors are rethrown as OgcConnectorException.
 */
using System;
using System.Xml;
using Mivolor.Controls.Controls.Layers.WFS.Exceptions;

namespace Mivolor.Controls.Controls.Layers.WFS.Capabilities
{
    /// <summary>
    /// The Service element contains information about the service as a whole (metadata), such
    /// as title, keywords, service contact information and so on. The Service element is
    /// mandatory, and its subelements are as follows.
    /// </summary>
    public class Service
    {
        /// <summary>
        /// Construct Service instance.
        /// </summary>
        public Service()
        {
            // String properties start empty rather than null, so callers can use them even when
            // the document omits the element; the two optional sub-objects stay null until they
            // are found.
            Abstract = string.Empty;
            AccessContraints = string.Empty;
            Fees = string.Empty;
            Name = string.Empty;
            Title = string.Empty;
            OnlineResource = string.Empty;
            KeywordList = null;
            ContactInformation = null;
        }

        public string Abstract { get; set; }

        public string AccessContraints { get; set; }

        public string Fees { get; set; }

        public string Name { get; set; }

        public string Title { get; set; }

        public string OnlineResource { get; set; }

        public KeywordList KeywordList { get; set; } // Optional

        public ContactInformation ContactInformation { get; set; } // Optional

        /// <summary>
        /// The element name is ServiceIdentification although the class is Service; this constant
        /// both ends the read loop and appears in the error message.
        /// </summary>
        public const string XmlName = "ServiceIdentification";

        public static Service ReadFrom(WfsXmlReader reader)
        {
            try
            {
                var service = new Service();

                if (!reader.IsEmptyElement)
                {
                    reader.Read();

                    while (!(reader.NodeType == XmlNodeType.EndElement && reader.Name.EndsWith(XmlName)))
                    {
                        if (reader.NodeType == XmlNodeType.Element)
                        {
                            // Branch order matters because the tests are suffix matches: the first
                            // suffix that fits wins, so any element whose name ends in Name lands
                            // in the Name branch.
                            if (reader.Name.EndsWith("Abstract"))
                            {
                                // ReadString leaves the reader on the child's end tag, which the
                                // Read at the bottom of the loop then steps past.
                                service.Abstract = reader.ReadString();
                            }
                            else if (reader.Name.EndsWith("AccessConstraints"))
                            {
                                service.AccessContraints = reader.ReadString();
                            }
                            else if (reader.Name.EndsWith("Fees"))
                            {
                                service.Fees = reader.ReadString();
                            }
                            else if (reader.Name.EndsWith("Name"))
                            {
                                service.Name = reader.ReadString();
                            }
                            else if (reader.Name.EndsWith("Title"))
                            {
                                service.Title = reader.ReadString();
                            }
                            else if (reader.Name.EndsWith("OnlineResource"))
                            {
                                service.OnlineResource = reader.ReadString();
                            }
                            else if (reader.Name.EndsWith("KeywordList"))
                            {
                                // The nested reader takes over the cursor, and the loop's
                                // following Read advances from wherever that reader leaves it.
                                service.KeywordList = KeywordList.ReadFrom(reader);
                            }
                            else if (reader.Name.EndsWith("ContactInformation"))
                            {
                                service.ContactInformation = ContactInformation.ReadFrom(reader);
                            }
                        }
                        reader.Read();
                    }
                }
                return service;
            }
            catch (Exception ex)
            {
                // An OgcConnectorException raised by a nested reader is passed on as is; anything
                // else is wrapped with the element name.
                if (ex is OgcConnectorException)
                    throw ex;
                throw new OgcConnectorException(string.Format("Could not read {0} element.", XmlName), ex);
            }
        }
    }
}

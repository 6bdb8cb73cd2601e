/*
 * Reads a ServiceIdentification element into a Service holding text fields, a keyword list and
 * contact details. ReadFrom starts on the element's start tag and visits every node until the
 * matching end tag. Each child element is routed by the suffix of its name: simple values are
 * taken with ReadString, and KeywordList and ContactInformation are handed to their own ReadFrom.
 * Unrecognised elements are stepped over. Any failure that is not already an OgcConnectorException
 * is rethrown wrapped in one that names this element.
 */
using System;
using System.Xml;
using Mivolor.Controls.Controls.Layers.WFS.Capabilities;
using Mivolor.Controls.Controls.Layers.WFS.Exceptions;

namespace Mivolor.Controls.Controls.Layers.WFS.Capabilities
{
    public class Service
    {
        public const string XmlName = "ServiceIdentification";


        public String Abstract { get; set; }
        public String AccessContraints { get; set; }
        public String Fees { get; set; }
        public String Name { get; set; }
        public String Title { get; set; }
        public string OnlineResource { get; set; }
        public KeywordList KeywordList { get; set; }
        public ContactInformation ContactInformation { get; set; }



        /// <summary>
        /// Text fields start empty, so an element missing from the document yields an empty string
        /// rather than null. The two nested objects stay null unless their element is present.
        /// </summary>
        public Service()
        {
            Abstract = String.Empty;
            AccessContraints = String.Empty;
            Fees = String.Empty;
            Name = String.Empty;
            Title = String.Empty;
            OnlineResource = String.Empty;
            KeywordList = null;
            ContactInformation = null;
        }



        public static Service ReadFrom(WfsXmlReader reader)
        {
            try
            {
                Service service = new Service();

                // An empty ServiceIdentification element has no end tag, so the defaults are
                // returned unchanged.
                if (!reader.IsEmptyElement)
                {
                    reader.Read();
                    // Suffix matching lets namespace-prefixed names, such as ows:Title, end the
                    // loop and match the branches below.
                    while (!(reader.NodeType == XmlNodeType.EndElement && reader.Name.EndsWith(XmlName)))
                    {
                        if (reader.NodeType == XmlNodeType.Element)
                        {
                            // The branches are tested in order and the first suffix match wins.
                            // For example, any element name ending in "Name" is stored as Name.
                            if (reader.Name.EndsWith("Abstract"))
                            {
                                service.Abstract = reader.ReadString();
                            }
                            else if (reader.Name.EndsWith("AccessConstraints"))
                            {
                                // The AccessConstraints element is stored in the property spelled
                                // AccessContraints.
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
                                // The nested reader receives the reader positioned on the
                                // KeywordList start tag; reading continues from wherever it leaves
                                // the reader.
                                service.KeywordList = KeywordList.ReadFrom(reader);
                            }
                            else if (reader.Name.EndsWith("ContactInformation"))
                            {
                                service.ContactInformation = ContactInformation.ReadFrom(reader);
                            }

                        }
                        // This advances past the node just handled, whether or not it matched a
                        // branch.
                        reader.Read();
                    }
                }
                return service;
            }
            catch (Exception ex)
            {
                if (ex is OgcConnectorException)
                {
                    throw ex;
                }
                else
                {
                    // The original exception is kept as the inner exception.
                    throw new OgcConnectorException(string.Format("Could not read {0} element.", Service.XmlName), ex);
                }
            }
        }
    }
}

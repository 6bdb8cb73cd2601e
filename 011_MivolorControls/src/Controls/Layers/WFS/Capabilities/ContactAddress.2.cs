/*
 * Holds the six text parts of a service provider's contact address and fills them from a
 * ContactAddress XML element. ReadFrom walks the nodes up to the closing ContactAddress tag. It
 * sends each child element's text to a property by a case-insensitive substring match on the
 * element's name. It wraps any failure in OgcConnectorException.
 */
using System;
using Mivolor.Controls.Controls.Layers.WFS.Exceptions;
using System.Xml;

namespace Mivolor.Controls.Controls.Layers.WFS.Capabilities
{
    /// <summary>
    /// Contact address of the service provider.
    /// </summary>
    public class ContactAddress
    {
        public const string XmlName = "ContactAddress";

        /// <summary>
        /// Ctors the default instance.
        /// </summary>
        public ContactAddress()
        {
            // Every property starts as an empty string, so a part missing from the XML reads back
            // as empty rather than null.
            AddressType = string.Empty;
            Address = string.Empty;
            City = string.Empty;
            StateOrProvince = string.Empty;
            PostCode = string.Empty;
            Country = string.Empty;
        }

        /// <summary>
        /// Creates an instance of <see cref="ContactAddress"/> parsing <see cref="reader"/>.
        /// </summary>
        /// <param name="reader"> A reader positioned on &lt;ContactAddress&gt; element.</param>
        /// <returns> A new instance of <see cref="ContactAddress"/> </returns>
        public static ContactAddress ReadFrom(WfsXmlReader reader)
        {
            try 
            {
                ContactAddress res = new ContactAddress();

                // An empty element such as <ContactAddress/> has no end tag, so the loop is
                // skipped and the defaults are returned with the reader still on that element.
                if (!reader.IsEmptyElement) {
                    reader.Read();
                    // Advances node by node until the end tag named ContactAddress; non-element
                    // nodes only move the reader on.
                    while(reader.NodeType != XmlNodeType.EndElement || reader.Name!=XmlName) 
                    {
                        if (reader.NodeType == XmlNodeType.Element) 
                        {
                            // The match is IndexOf on the lowered name, so prefixed names such as
                            // wfs:City also match. The addresstype test must come before the
                            // address test, because any name containing addresstype also contains
                            // address and would otherwise be stored in Address.
                            if (reader.Name.ToLower().IndexOf("addresstype") > -1) 
                            {
                                res.AddressType = reader.ReadString();
                            } 
                            else if (reader.Name.ToLower().IndexOf("address") > -1) 
                            {
                                res.Address = reader.ReadString();
                            } 
                            else if (reader.Name.ToLower().IndexOf("city") > -1) 
                            {
                                res.City = reader.ReadString();
                            } 
                            else if (reader.Name.ToLower().IndexOf("stateorprovince") > -1) 
                            {
                                res.StateOrProvince = reader.ReadString();
                            } 
                            else if (reader.Name.ToLower().IndexOf("postcode") > -1) 
                            {
                                res.PostCode = reader.ReadString();
                            } 
                            else if (reader.Name.ToLower().IndexOf("country") > -1) 
                            {
                                res.Country = reader.ReadString();
                            } 
                        }
                        reader.Read();
                    }
                }
                return res;
            } catch(Exception e) { 
                // An OgcConnectorException from a nested call is passed on unchanged; any other
                // exception is wrapped with a message naming the element.
                if (e is OgcConnectorException) {
                    throw (OgcConnectorException)e;
                } else
                    throw new OgcConnectorException(string.Format("Could not read {0} element.", XmlName), e);
            }
        }

        public string AddressType { get; set; }
        public string Address { get; set;  }
        public string City { get; set;  }
        public string StateOrProvince { get; set;  }
        public string PostCode { get; set;  }
        public string Country { get; set;  }

    }
}

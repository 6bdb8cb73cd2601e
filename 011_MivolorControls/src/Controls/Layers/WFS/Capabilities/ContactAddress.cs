/*
 * Builds a ContactAddress from the reader's current element by walking its children up to the
 * matching end tag and copying the text of recognized children into six string properties. A child
 * is recognized by a case-insensitive substring test on its name, so prefixed or longer names also
 * match, and any other node is stepped over. Exceptions other than OgcConnectorException are
 * wrapped in one that names the element.
 */
using System.Xml;
using Mivolor.Controls.Controls.Layers.WFS.Exceptions;
using System;

namespace Mivolor.Controls.Controls.Layers.WFS.Capabilities
{
    public class ContactAddress
    {
        public const string XmlName = "ContactAddress";
        

        /// <summary>
        /// Every property starts as an empty string, so a child that is absent leaves an empty
        /// value instead of null.
        /// </summary>
        public ContactAddress()
        {
            AddressType = string.Empty;
            Address = string.Empty;
            City = string.Empty;
            StateOrProvince = string.Empty;
            PostCode = string.Empty;
            Country = string.Empty;
        }


        public static ContactAddress ReadFrom(WfsXmlReader reader)
        {
            try
            {
                ContactAddress contactAddress = new ContactAddress();

                // A self-closing element has no children and yields the all-empty instance.
                if (!reader.IsEmptyElement)
                {
                    reader.Read();
                    // The loop ends only at an end tag named exactly ContactAddress; end tags of
                    // the children are passed over.
                    while (reader.NodeType != XmlNodeType.EndElement ||
                           reader.Name != XmlName)
                    {
                        if (reader.NodeType == XmlNodeType.Element)
                        {
                            // AddressType is tested before the plain "address" test below, because
                            // any name containing "addresstype" also contains "address" and would
                            // otherwise be stored in Address.
                            if (reader.Name.ToLower().IndexOf("addresstype") > -1)
                            {
                                contactAddress.AddressType = reader.ReadString();
                            }
                            else if (reader.Name.ToLower().IndexOf("address") > -1)
                            {
                                contactAddress.Address = reader.ReadString();
                            }
                            else if (reader.Name.ToLower().IndexOf("city") > -1)
                            {
                                contactAddress.City = reader.ReadString();
                            }
                            else if (reader.Name.ToLower().IndexOf("stateorprovince") > -1)
                            {
                                contactAddress.StateOrProvince = reader.ReadString();
                            }
                            else if (reader.Name.ToLower().IndexOf("postcode") > -1)
                            {
                                contactAddress.PostCode = reader.ReadString();
                            }
                            else if (reader.Name.ToLower().IndexOf("country") > -1)
                            {
                                contactAddress.Country = reader.ReadString();
                            }
                        }

                        // Advances one node on every pass, whether or not the node was used.
                        reader.Read();
                    }
                }

                return contactAddress;
            }
            catch (Exception ex)
            {
                // Connector exceptions are rethrown unchanged instead of being wrapped a second
                // time.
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

        public string AddressType { get; set; }

        public string Address { get; set; }

        public string City { get; set; }

        public string StateOrProvince { get; set; }
        
        public string PostCode { get; set; }

        public string Country { get; set; }
    }
}

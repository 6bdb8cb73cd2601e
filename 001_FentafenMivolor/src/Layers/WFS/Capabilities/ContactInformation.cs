using System;
using Mivolor.Controls.Controls.Layers.WFS.Exceptions;

namespace Mivolor.Controls.Controls.Layers.WFS.Capabilities
{
    /// <summary>
    /// Represents the information of the contact.
    /// </summary>
    public class ContactInformation
    {
        /// <summary>
        /// Name of the representator element.
        /// </summary>
        public const string XmlName = "ContactInformation";

        /// <summary>
        /// Constructor.
        /// </summary>
        public ContactInformation()
        {
            // Missing elements leave the text values empty, while person and address stay null.
            this.ContactPosition = String.Empty;
            this.ContactVoiceTelephone = String.Empty;
            this.ContactFacsimileTelephone = String.Empty;
            this.ContactElectronicMailAddress = String.Empty;
            this.ContactPersonPrimary = null;
            this.ContactAddress = null;
        }

        /// <summary>
        /// Reads this object from an xml element. The current position
        /// of the WfsXmlReader object must be at the start tag (namespace and 
        /// local name are 'ContactInformation') of the element.
        /// </summary>
        /// <param name="reader">The WfsXmlReader object.</param>
        /// <returns>An instance of this object class.</returns>
        public static ContactInformation ReadFrom(WfsXmlReader reader)
        {
            try
            {
                // A self-closing element returns these defaults without moving the reader.
                ContactInformation contactInformation = new ContactInformation();
                // There will be contact elements within this element.
                // If empty we do nothing.
                if (reader.IsEmptyElement == false)
                {
                    // Steps past the start tag onto the first child node.
                    reader.Read(); // next element
                    // Stops only at the end tag whose local name is ContactInformation, with or
                    // without a prefix. Every other node is stepped through one at a time, so
                    // unknown elements and their contents are passed over.
                    while ((reader.NodeType != System.Xml.XmlNodeType.EndElement) ||
                            (reader.LocalName != XmlName))
                    {
                        if (reader.NodeType == System.Xml.XmlNodeType.Element)
                        {
                            // Only the listed child names are read; any other element is passed
                            // over.
                            switch (reader.Name)
                            {
                                case "PositionName": // string
                                    contactInformation.ContactPosition = reader.ReadString();
                                    break;
                                case "Voice": // string
                                    contactInformation.ContactVoiceTelephone = reader.ReadString();
                                    break;
                                case "Facsimile": // string
                                    contactInformation.ContactFacsimileTelephone = reader.ReadString();
                                    break;
                                case "ContactElectronicMailAddress": // string
                                    contactInformation.ContactElectronicMailAddress = reader.ReadString();
                                    break;
                                case "ContactPersonPrimary":
                                    contactInformation.ContactPersonPrimary = ContactPersonPrimary.ReadFrom(reader);
                                    break;
                                case "ContactAddress":
                                    contactInformation.ContactAddress = ContactAddress.ReadFrom(reader);
                                    break;
                            }
                        }
                        reader.Read(); // next element
                    }
                }
                // done
                return contactInformation;
            }
            catch (Exception ex)
            {
                // An OgcConnectorException, for example from the nested readers, is thrown again
                // unchanged. Any other error is wrapped with the element name.
                if (ex is OgcConnectorException)
                {
                    throw ex;
                }
                else
                {
                    // create more specific exception
                    throw new OgcConnectorException(String.Format("Could not read {0} element.", XmlName), ex);
                }
            }
        }
        #region properties

        /// <summary>
        /// Gets the contact position as a String.
        /// </summary>
        public string ContactPosition
        {
            get;
            set;
        }

        /// <summary>
        /// Gets the voice telephonenr of the contact as a String.
        /// </summary>
        public string ContactVoiceTelephone
        {
            get;
            set;
        }

        /// <summary>
        /// Gets the facsimile telephonenr of the contact as a String.
        /// </summary>
        public string ContactFacsimileTelephone
        {
            get;
            set;
        }

        /// <summary>
        /// Gets the electronic email address of the contact as a String.
        /// </summary>
        public string ContactElectronicMailAddress
        {
            get;
            set;
        }

        /// <summary>
        /// Gets the primary contact person information of the contact.
        /// </summary>
        public ContactPersonPrimary ContactPersonPrimary
        {
            get;
            set;
        }

        /// <summary>
        /// Gets the contact address information of the entiyt.
        /// </summary>
        public ContactAddress ContactAddress
        {
            get;
            set;
        }

        #endregion
    }
}

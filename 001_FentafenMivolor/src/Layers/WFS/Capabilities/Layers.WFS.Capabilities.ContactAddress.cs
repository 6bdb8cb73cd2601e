/*
 * Reads a ContactAddress XML element into an object whose six string fields start empty, so a
 * child element that is missing or not recognised leaves its field as an empty string. ReadFrom
 * walks the element's children with the shared WfsXmlReader and stops on the matching end tag. Any
 * failure other than an OgcConnectorException is wrapped in a new one.
 */
using System;
using System.Xml;

using Fentafen.Mivolor.Layers.WFS.Exceptions;

namespace Fentafen.Mivolor.Layers.WFS.Capabilities
{
	public class ContactAddress
	{
		public const string XmlName = "ContactAddress";
		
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
				ContactAddress ca = new ContactAddress();
				if (!reader.IsEmptyElement)
				{
					reader.Read();
					// The end tag matches with or without a namespace prefix, e.g. ContactAddress
					// or wfs:ContactAddress.
					while (!(reader.NodeType == XmlNodeType.EndElement && (reader.Name == XmlName || reader.Name.EndsWith(":" + XmlName))))
					{
						if (reader.NodeType == XmlNodeType.Element)
						{
							// Child names match by case-insensitive substring, so addresstype must
							// be tested before address, which would otherwise also catch
							// AddressType.
							if (reader.Name.ToLower().IndexOf("addresstype")>-1) 
							{
								ca.AddressType = reader.ReadString();
							}
							else if (reader.Name.ToLower().IndexOf("address")>-1)  {
								ca.Address = reader.ReadString();
							}
							else if (reader.Name.ToLower().IndexOf("city")>-1) {
								ca.City = reader.ReadString();
							}
							else if (reader.Name.ToLower().IndexOf("stateorprovince")>-1) {
								ca.StateOrProvince = reader.ReadString();
							}
							else if (reader.Name.ToLower().IndexOf("postcode")>-1) {
								ca.PostCode = reader.ReadString();
							}
							else if (reader.Name.ToLower().IndexOf("country")>-1) {
								ca.Country = reader.ReadString();
							}
						}
						reader.Read();
					}
				}
				return ca;
			}
			catch (Exception ex)
			{
				if (ex is OgcConnectorException)
				{
					throw ex;
				}
				throw new OgcConnectorException(string.Format("Could not read {0} element.", XmlName), ex);
			}
		}
		
		public string AddressType {get;set;}
		public string Address {get;set;}
		public string City {get;set;}
		public string StateOrProvince {get;set;}
		public string PostCode {get;set;}
		public string Country {get;set;}
		}
}

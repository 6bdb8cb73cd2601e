/*
 * Reads the UserDefinedSymbolization element, whose four flags come only from its attributes,
 * since the element has no child content to consume. A flag becomes true only when its attribute
 * value is exactly "1", so an absent or empty attribute, or any other value, leaves it false.
 */
using System;
using Fentafen.Mivolor.Layers.WFS.Exceptions;
namespace Fentafen.Mivolor.Layers.WFS.Capabilities
{
	public class UserDefinedSymbolization
	{
		public const string XmlName = "UserDefinedSymbolization";

		public bool SupportSld;
		public bool UserLayer;
		public bool UserStyle;
		public bool RemoteWfs;
	    
		public static UserDefinedSymbolization ReadFrom(WfsXmlReader reader)
		{
			try
			{
				UserDefinedSymbolization ud = new UserDefinedSymbolization();
				if (reader.HasAttributes)
				{
					while (reader.MoveToNextAttribute())
					{
						string attributeValue = reader.ReadContentAsString();

						if (attributeValue.Length > 0)
						{
							// Names match by suffix, so a prefixed attribute still sets its flag.
							if (reader.Name.EndsWith("SupportSLD"))
							{
								ud.SupportSld = (attributeValue == "1");
							}
							if (reader.Name.EndsWith("UserLayer"))
							{
								ud.UserLayer = (attributeValue == "1");
							}
							if (reader.Name.EndsWith("UserStyle"))
							{
								ud.UserStyle = (attributeValue == "1");
							}
							if (reader.Name.EndsWith("RemoteWFS"))
							{
								ud.RemoteWfs = (attributeValue == "1");
							}
						}
					}
					// Moves the reader from the last attribute back to the element node, so the
					// caller resumes from the element itself.
					reader.MoveToElement();
				}
				// UserDefinedSymbolizationType has no content !!! Documentation is wrong
				return ud;
			}
			catch(Exception ex)
			{
				if (ex is OgcConnectorException)
				{
					throw ex;
				}
				throw new OgcConnectorException(string.Format("Could not read {0} element.", XmlName), ex);
			}
		}
	}
}

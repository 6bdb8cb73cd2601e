using System;
using System.Linq;
using Mivolor.Controls.Controls.Layers.WFS.Exceptions;

namespace Mivolor.Controls.Controls.Layers.WFS.Capabilities
{
    /// <summary>
    /// Required capabilities of services that employ WFS and SE/SLD, to control client operations. 
    /// </summary>
    public class UserDefinedSymbolization
    {
        public const string XmlName = "UserDefinedSymbolization";

        /// <summary>
        /// If TRUE the server supports SLD, if FALSE, it still may support SE.
        /// </summary>
        public bool SupportSld ;

        /// <summary>
        /// If TRUE the server can accept a WFS Layer Descriptor with named Layer.
        /// </summary>
        public bool UserLayer ;

        /// <summary>
        /// If TRUE the server can accept a WFS Layer Descriptor with a user-defined Style.
        /// </summary>
        public bool UserStyle ;

        /// <summary>
        ///  If TRUE the server can retrieve WFS Layer Descriptors for named layers from remote servers. 
        /// </summary>
        public bool RemoteWfs ;

        /// <summary>
        /// Creates an instance of <see cref="UserDefinedSymbolization"/> parsing <see cref="reader"/>.
        /// </summary>
        /// <param name="reader"> A reader positioned on &lt;UserDefinedSymbolization&gt; element.</param>
        /// <returns> A new instance of <see cref="UserDefinedSymbolization"/> </returns>
        public static UserDefinedSymbolization ReadFrom(WfsXmlReader reader)
        {
            try 
            {
                UserDefinedSymbolization res = new UserDefinedSymbolization();
                if(reader.HasAttributes)
                {
                    // Attribute names are matched by suffix, so a namespace-prefixed name such as
                    // "sld:UserStyle" still sets its flag.
                    while(reader.MoveToNextAttribute())
                    {
                        string s = reader.ReadContentAsString();
                        // Empty values are skipped, so the flag keeps its default of false.
                        if(s.Length>0)
                        {
                            // Only the exact value "1" sets a flag to true; "true", "0" or any
                            // other text leaves it false.
                            if(reader.Name.EndsWith("SupportSLD"))
                                res.SupportSld = (s=="1");
                            if(reader.Name.EndsWith("UserLayer"))
                                res.UserLayer = (s=="1");
                            if(reader.Name.EndsWith("UserStyle"))
                                res.UserStyle = (s=="1");
                            if(reader.Name.EndsWith("RemoteWFS"))
                                res.RemoteWfs = (s=="1");
                        }
                    }
                    // Moves the reader back from the last attribute to the element, so the caller
                    // continues reading from the element itself.
                    reader.MoveToElement();
                }
                return res;
            } catch(Exception e) { 
                // An OgcConnectorException is rethrown unwrapped; any other failure is wrapped in
                // one that names this element.
                if (e is OgcConnectorException) {
                    throw (OgcConnectorException)e;
                } else
                    throw new OgcConnectorException(string.Format("Could not read {0} element.", XmlName), e);
            }
        }
    }
}

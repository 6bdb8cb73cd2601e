/*
 * Reads the HTTP element of a WFS capabilities document into a dictionary of request methods keyed
 * by MethodName. Child elements whose local name matches a MethodName member are parsed by
 * Method.ReadFrom, and any other nodes are skipped. Reading stops at the closing element whose
 * name ends with "HTTP". Failures are rethrown as OgcConnectorException.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using Mivolor.Controls.Controls.Layers.WFS.Exceptions;

namespace Mivolor.Controls.Controls.Layers.WFS.Capabilities
{
    public class Http
    {
        public const string XmlName = "HTTP";
        public Dictionary<MethodName, Method> Methods = new Dictionary<MethodName, Method>();

        public static Http ReadFrom(WfsXmlReader reader)
        {
            // Every MethodName member name, used to decide which child elements are methods.
            List<string> memberList = new List<string>(Enum.GetNames(typeof(MethodName)));
            try
            {
                Http p = new Http();
                if (!reader.IsEmptyElement)
                {
                    reader.Read();
                    // The EndsWith test also matches a prefixed closing tag such as "ows:HTTP".
                    while (reader.NodeType != XmlNodeType.EndElement || !reader.Name.EndsWith(XmlName))
                    {
                        if (reader.NodeType == XmlNodeType.Element && memberList.IndexOf(reader.LocalName) >= 0)
                        {
                            MethodName methodName = (MethodName)Enum.Parse(typeof(MethodName), reader.LocalName);
                            // If a method name appears twice, Dictionary.Add throws, and the catch
                            // below wraps that error.
                            p.Methods.Add(methodName, Method.ReadFrom(reader, methodName));

                        }
                        reader.Read();
                    }
                }
                return p;
            }
            catch (Exception e)
            {
                // An OgcConnectorException from Method.ReadFrom passes through unwrapped, so it is
                // not nested twice.
                if (e is OgcConnectorException)
                {
                    throw e;
                }
                throw new OgcConnectorException(String.Format("Could not read {0} element.", XmlName), e);
            }
        }
    }
}

/*
 * Reads one FeatureType element of a WFS capabilities document into strings, a list of SRS codes,
 * output formats and a bounding box, then picks one preferred SRS from the collected codes. Child
 * elements are matched by name suffix, so namespace prefixes do not matter. Output formats and the
 * WGS84 bounding box are parsed by handing the reader to OutputFormat.ReadFrom and
 * LatLonBoundingBox.ReadFrom. Connector exceptions pass through, and any other exception is
 * wrapped with the element name.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using Mivolor.Controls.Controls.Layers.WFS.Exceptions;

namespace Mivolor.Controls.Controls.Layers.WFS.Capabilities
{
    public class FeatureType
    {
        public const string XmlName = "FeatureType";


        /// <summary>
        /// Strings and lists start empty; LatLonBoundingBox stays null when the element has no
        /// WGS84BoundingBox child.
        /// </summary>
        public FeatureType()
        {
            Abstract = String.Empty;
            Keywords = String.Empty;
            Name = String.Empty;
            SRS = new List<string>();
            BEST_SRS = String.Empty;
            Title = String.Empty;
            OutputFormats = new List<OutputFormat>();
            LatLonBoundingBox = null;
        }

        public static FeatureType ReadFrom(WfsXmlReader reader)
        {
            try
            {
                FeatureType featureType = new FeatureType();

                if (!reader.IsEmptyElement)
                {
                    reader.Read();
                    // Stops at the first end tag whose name ends with FeatureType, so a prefixed
                    // form such as wfs:FeatureType also closes the loop.
                    while (reader.NodeType != XmlNodeType.EndElement ||
                           !reader.Name.EndsWith(XmlName))
                    {
                        if (reader.NodeType == XmlNodeType.Element)
                        {
                            // The first matching suffix wins, so for example any element whose
                            // name ends in Name, whatever its prefix, sets Name.
                            if (reader.Name.EndsWith("Abstract"))
                            {
                                featureType.Abstract = reader.ReadString();
                            }
                            else if (reader.Name.EndsWith("Keywords"))
                            {
                                featureType.Keywords = reader.ReadString();
                            }
                            else if (reader.Name.EndsWith("Name"))
                            {
                                featureType.Name = reader.ReadString();
                            }
                            else if (reader.Name.EndsWith("DefaultSRS"))
                            {
                                // DefaultSRS and OtherSRS feed the same list in document order, so
                                // the default code is first only if it appears first.
                                featureType.SRS.Add(reader.ReadString());
                            }
                            else if (reader.Name.EndsWith("OtherSRS"))
                            {
                                featureType.SRS.Add(reader.ReadString());
                            }
                            else if (reader.Name.EndsWith("Title"))
                            {
                                featureType.Title = reader.ReadString();
                            }
                            else if (reader.Name.EndsWith("OutputFormats"))
                            {
                                featureType.OutputFormats.Add(OutputFormat.ReadFrom(reader));
                            }
                            else if (reader.Name.EndsWith("WGS84BoundingBox"))
                            {
                                featureType.LatLonBoundingBox = LatLonBoundingBox.ReadFrom(reader);
                            }
                        }

                        reader.Read();
                    }
                }

                // getBestSRS indexes the list, so it is called only when at least one code was
                // read; otherwise BEST_SRS stays empty.
                if (featureType.SRS.Count > 0)
                {
                    featureType.BEST_SRS = getBestSRS(featureType.SRS);
                }

                return featureType;
            }
            catch (Exception ex)
            {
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

        /// <summary>
        /// Chooses one SRS code by priority: the first Web Mercator code (EPSG:3785, 900913 or
        /// 3857) is returned at once, else the first EPSG:4326 or EPSG:4258 entry, else the first
        /// entry with any other code. Example: ["EPSG:31467", "EPSG:4258", "EPSG:4326"] returns
        /// EPSG:4258, and adding "EPSG:900913" anywhere returns that instead.
        /// </summary>
        public static string getBestSRS(List<string> srs_list)
        {
            string srs_epsg_4326 = string.Empty;
            string srs_other = string.Empty;

            foreach (var item in srs_list)
            {
                if (item == "EPSG:3785" || item == "EPSG:900913" || item == "EPSG:3857")
                {
                    return item;
                }
                else if (item == "EPSG:4326" || item == "EPSG:4258")
                {
                    if (srs_epsg_4326 == string.Empty)
                    {
                        srs_epsg_4326 = item;
                    }
                }
                else
                {
                    if (srs_other == string.Empty)
                    {
                        srs_other = item;
                    }
                }
            }

            if (srs_epsg_4326 != string.Empty)
            {
                return srs_epsg_4326;
            }
            else if (srs_other != string.Empty)
            {
                return srs_other;
            }
            else
            {
                // Reached only when every entry is an empty string; an empty list would throw
                // here, which is why ReadFrom checks the count first.
                return srs_list[0];
            }
        }

        public string Abstract { get; set; }

        public string Keywords { get; set; }

        public string Name { get; set; }

        public List<string> SRS { get; set; }

        public string BEST_SRS { get; set; }

        public string Title { get; set; }

        public List<OutputFormat> OutputFormats { get; set; }

        public LatLonBoundingBox LatLonBoundingBox { get; set; }
    }
}

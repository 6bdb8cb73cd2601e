/*
 * Parses a FeatureType element of a WFS capabilities document into a FeatureType, matching child
 * elements by name suffix so that namespace prefixes do not matter. Text children fill Abstract,
 * Keywords, Name and Title, and every DefaultSRS and OtherSRS is appended to SRS in document
 * order. OutputFormats and WGS84BoundingBox children are handed to OutputFormat.ReadFrom and
 * LatLonBoundingBox.ReadFrom. Once the element has been consumed, getBestSRS picks one entry of
 * SRS as BEST_SRS. Read failures other than OgcConnectorException are rethrown wrapped in one that
 * names the element.
 */
using System.Xml;
using System;
using Mivolor.Controls.Controls.Layers.WFS.Exceptions;
using System.Collections.Generic;

namespace Mivolor.Controls.Controls.Layers.WFS.Capabilities
{
    public class FeatureType
    {
        public const string XmlName = "FeatureType";

        /// <summary>
        /// Initializes a new instance of the FeatureType class.
        /// </summary>
        public FeatureType()
        {
            Abstract = string.Empty;
            Keywords = string.Empty;
            Name = string.Empty;
            SRS = new List<string>();
            BEST_SRS = string.Empty;
            Title = string.Empty;
            OutputFormats = new List<OutputFormat>();
            LatLonBoundingBox = null;
        }

        /// <summary>
        /// Initializes a new instance of the FeatureType class.
        /// </summary>
        public static FeatureType ReadFrom(WfsXmlReader reader)
        {
            try
            {
                FeatureType featureType = new FeatureType();
                if (!reader.IsEmptyElement)
                {
                    reader.Read();
                    // Loops until the end tag whose name ends in FeatureType; an end tag with any
                    // other name does not stop it.
                    while ((reader.NodeType != XmlNodeType.EndElement) || (!reader.Name.EndsWith(XmlName)))
                    {
                        if (reader.NodeType == XmlNodeType.Element)
                        {
                            // The checks run in this order and the first suffix match wins, so an
                            // element whose name ends in Name is taken as the layer name whatever
                            // its prefix.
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
                                // DefaultSRS and OtherSRS both land in the one list, so the
                                // default comes first only if it comes first in the document;
                                // getBestSRS breaks ties by list position.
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
                // With no SRS children BEST_SRS keeps its empty default, because getBestSRS reads
                // srs_list[0] and would throw on an empty list.
                if (featureType.SRS.Count > 0)
                {
                    featureType.BEST_SRS = getBestSRS(featureType.SRS);
                }
                return featureType;                
            }
            catch (Exception ex)
            {
                if (ex is OgcConnectorException)
                    throw ex;
                throw new OgcConnectorException(String.Format("Could not read {0} element.", XmlName), ex);
            }
        }

        /// <summary>
        /// Ranks codes in three tiers. The first EPSG:3785, EPSG:900913 or EPSG:3857 is returned at
        /// once; failing that, the first EPSG:4326 or EPSG:4258; failing that, the first code of
        /// any other kind, held in Best3857. For example, [EPSG:2154, EPSG:4258, EPSG:3857] returns
        /// EPSG:3857 on the third item, while [EPSG:2154, EPSG:4258] returns EPSG:4258. The list
        /// must not be empty.
        /// </summary>
        public static string getBestSRS(List<String> srs_list)
        {
            String Best4326 = String.Empty;
            String Best3857 = String.Empty;

            foreach (var srs in srs_list)
            {
                if ((srs == "EPSG:3785") || (srs == "EPSG:900913") || (srs == "EPSG:3857"))
                {
                    return srs;
                }
                if ((srs == "EPSG:4326") || (srs == "EPSG:4258"))
                {
                    if (Best4326 == String.Empty)
                    {
                        Best4326 = srs;
                    }
                } else
                {
                    if (Best3857 == String.Empty)
                    {
                        Best3857 = srs;
                    }
                }
            }

            if (Best4326 != String.Empty)
            {
                 return Best4326;
            }

            if (Best3857 != String.Empty)
            {
                return Best3857;
            }

            // Reached only when every entry is an empty string, since any other entry fills one of
            // the two candidates; the result is then that empty first entry.
            return srs_list[0];
        }


        public string Abstract
        {
            get;
            set;
        }

        /// <summary>
        /// Keywords available for the application.
        /// </summary>
        public string Keywords
        {
            get;
            set;
        }

        /// <summary>
        /// The unique layer name that can be requested by GetMap request.
        /// </summary>
        public string Name
        {
            get;
            set;
        }

        /// <summary>
        /// Supported SRSs for this layer.
        /// </summary>
        public List<string> SRS
        {
            get;
            set;
        }

        /// <summary>
        /// Best supported SRS id this layer.
        /// </summary>
        public string BEST_SRS
        {
            // Set only by ReadFrom; an instance made with the constructor keeps the empty string.
            get;
            set;
        }

        /// <summary>
        /// The friendly layer title.
        /// </summary>
        public string Title
        {
            get;
            set;
        }

        /// <summary>
        /// Acceptable rendering formats for this layer.
        /// </summary>
        public List<OutputFormat> OutputFormats
        {
            get;
            set;
        }

        /// <summary>
        /// Bounding box in latitude and longitude.
        /// </summary>
        public LatLonBoundingBox LatLonBoundingBox
        {
            get;
            set;
        }
    }
}

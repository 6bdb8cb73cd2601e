using System;
using System.Xml;
using System.Globalization;
using Mivolor.Controls.Controls.Layers.WFS.Exceptions;
using System.Xml.Serialization;

namespace Mivolor.Controls.Controls.Layers.WFS
{
    /// <summary>
    /// Represents a rectangular geographic area, defined by the lower and upper coordinates
    /// in the specified spatial reference system.
    /// </summary>    
    public class BoundingBox
    {
        /// <summary>
        /// The name of the XML element that contains information about the bounding box
        /// associated with the vector map.
        /// </summary>
        public const string XmlName ="BoundingBox";

        /// <summary>
        /// NaN marks an unset coordinate; IsNull, Width, Height and Reaspect all rely on NaN rather
        /// than zero meaning "not set".
        /// </summary>
        public double MinX = double.NaN;
        public double MinY = double.NaN;
        public double MaxX = double.NaN;
        public double MaxY = double.NaN;
        public string SRS;

        /// <summary>
        /// Constructs an empty bounding box, with all values set to NaN and no spatial reference system.
        /// </summary>
        public BoundingBox(){}

        /// <summary>
        /// Specifies the minimum and maximum x and y bounding values in a comma delimited string.
        /// </summary>
        /// <param name="s">A comma delimited string, i.e., "minx,miny,maxx,maxy"</param>
        public BoundingBox(string s)
        {
            // Any failure, whether fewer than four parts, a non-numeric part or a null string,
            // surfaces as the same ArgumentException.
            try
            {
                String[] boundArray = s.Split(new Char[] { ',' });
                this.MinX = Convert.ToDouble(boundArray[0].Trim());
                this.MinY = Convert.ToDouble(boundArray[1].Trim());
                this.MaxX = Convert.ToDouble(boundArray[2].Trim());
                this.MaxY = Convert.ToDouble(boundArray[3].Trim());
            }
            catch {
                throw new ArgumentException("Invalid bounding box string provided, must be four numbers separated by commas.");
            }
        }

        /// <summary>
        /// Specifies the minimum and maximum x and y bounding values in a comma delimited string, and the spatial reference system.
        /// </summary>
        /// <param name="s">A comma delimited string, i.e., "minx,miny,maxx,maxy"</param>
        /// <param name="srs">Spatial reference system</param>
        public BoundingBox(string s, string srs):this(s) {
            SRS = srs;
        }

        /// <summary>
        /// Specifiess the minimum and maximum x and y bounding values.
        /// </summary>
        /// <param name="minx">Minimum x value</param>
        /// <param name="miny">Minimum y value</param>
        /// <param name="maxx">Maximum x value</param>
        /// <param name="maxy">Maximum y value</param>
        public BoundingBox(double minx, double miny, double maxx, double maxy)
        {
            this.MinX = minx;
            this.MinY = miny;
            this.MaxX = maxx;
            this.MaxY = maxy;
        }

        /// <summary>
        /// Specifiess the minimum and maximum x and y bounding values, and the spatial reference system.
        /// </summary>
        /// <param name="minx">Minimum x value</param>
        /// <param name="miny">Minimum y value</param>
        /// <param name="maxx">Maximum x value</param>
        /// <param name="maxy">Maximum y value</param>
        /// <param name="srs">Spatial reference system</param>
        public BoundingBox(double minx, double miny, double maxx, double maxy, string srs):this(minx,miny,maxx,maxy) {
            SRS = srs;
        }

        /// <summary>
        /// Constructs a new BoundingBox by a copy of an existing one.
        /// </summary>
        /// <param name="box">An existing BoundingBox</param>
        public BoundingBox(BoundingBox box)
            : this(box.MinX, box.MinY, box.MaxX, box.MaxY, box.SRS) {
        }

        /// <summary>
        /// Returns true if any of the values are NaN;
        /// </summary>
        public bool IsNull {
            get {
                return (double.IsNaN(MinX) || double.IsNaN(MinY) || double.IsNaN(MaxX) || double.IsNaN(MaxY));
            }
        }

        /// <summary>
        /// Returns the difference between the MaxY and MinY values, or NaN if IsNull is
        /// true.
        /// </summary>
        public double Height {
            get {
                return IsNull ? double.NaN : MaxY - MinY;
            }
        }

        /// <summary>
        /// Returns the difference between the MaxX and MinX values, or NaN if IsNull is 
        /// true.
        /// </summary>
        public double Width {
            get {
                return IsNull ? double.NaN : MaxX - MinX;
            }
        }

        /// <summary>
        /// Expands the smaller dimension (height or width) to the newAspectRatio provided,
        /// keeping the larger dimension and the center unchanged. This will do nothing
        /// if the width or height is zero, the bounding box is NaN, or the new aspect ratio
        /// is zero or less.
        /// </summary>
        /// <param name="newAspectRatio">Target aspect ratio to reaspect this bounding box.</param>
        public void Reaspect(double newAspectRatio) {
            double oldWidth = Width;
            double oldHeight = Height;
            // Leaves the box untouched for degenerate input instead of producing NaN or infinite
            // sides.
            if (IsNull || oldWidth == 0 || oldHeight == 0 || !(newAspectRatio > 0)) return;
            double w;
            double h;
            // The wider-than-target case keeps the width and grows the height. Example: 10 by 2
            // with ratio 2 gives half-width 5, half-height 2.5, so the box becomes 10 by 5 about
            // the same center.
            if (oldWidth / oldHeight > newAspectRatio) {
                w = oldWidth * 0.5;
                h = w / newAspectRatio;
            } else {
                // Otherwise the height is kept and the width grown. Example: 2 by 10 with ratio 1
                // gives a 10 by 10 box.
                h = oldHeight * 0.5;
                w = h * newAspectRatio;
            }
            double cx = (MinX + MaxX) * 0.5; // old center
            double cy = (MinY + MaxY) * 0.5;
            MinX = cx - w;
            MinY = cy - h;
            MaxX = cx + w;
            MaxY = cy + h;
        }

        /// <summary>
        /// This takes the aspect ratio given by width and height and will increase the smaller
        /// dimension until the bounding box matches this new aspect ratio. The larger direction
        /// values will not change. An ArgumentException is thrown if both the width and
        /// the height are zero or less.
        /// </summary>
        /// <param name="width">The new width.</param>
        /// <param name="height">The new height.</param>
        public void Reaspect(double width, double height) {
            // Only rejects the case where both are non-positive; a zero height alone yields an
            // infinite ratio, and a negative ratio is then ignored by Reaspect.
            if (width <= 0 && height <= 0) {
                throw new ArgumentException("The width and height arguments must be greater than zero.");
            }
            Reaspect(width / height);
        }

        /// <summary>
        /// This takes the given side lengths from another bounding box and will increase
        /// the smaller dimension until this bounding box matches its aspect ratio.
        /// </summary>
        /// <param name="other">The bounding box whose aspect ratio this bounding box should take.</param>
        public void Reaspect(BoundingBox other) {
            // An empty other box gives NaN sides, which pass the check here and are then ignored
            // by Reaspect(double).
            Reaspect(other.Width, other.Height);
        }

        /// <summary>
        /// Symmetrically scales this extent, keeping it centered on the same point.
        /// 1.0 means no change.
        /// Bigger than 1.0 grows it.
        /// Reducing toward zero means shrink.
        /// </summary>
        /// <param name="scale">the ratio of the new size to the original size</param>
        public void ScaleBy(double scale) {
            // No NaN guard: an empty box stays NaN. A scale of 2 on a 4 by 2 box gives 8 by 4
            // about the same center.
            double cx = (MinX + MaxX) * 0.5;
            double cy = (MinY + MaxY) * 0.5;
            double w1 = (Width * scale) * 0.5;
            double h1 = (Height * scale) * 0.5;
            MinX = cx - w1;
            MinY = cy - h1;
            MaxX = cx + w1;
            MaxY = cy + h1;
        }

        /// <summary>
        /// Returns a comma delimited string of the values in the following order: minX, minY, maxX, maxY.
        /// </summary>
        /// <returns></returns>
        public override string ToString() {
            // Uses the current culture, so the output matches the string constructor only when
            // both run under the same culture.
            return string.Format("{0},{1},{2},{3}", MinX, MinY, MaxX, MaxY);
        }

        /// <summary>
        /// Reads a new bounding box from reader
        /// </summary>
        /// <param name="reader">A WfsXmlReader to take input from</param>
        /// <returns></returns>
        public static BoundingBox ReadFrom(WfsXmlReader reader) {
            return ReadFrom(reader, new BoundingBox(), BoundingBox.XmlName);
        }

        /// <summary>
        /// Shared reader for both the attribute form and the child element form; xmlName is used
        /// only in the error message.
        /// </summary>
        protected static BoundingBox ReadFrom(WfsXmlReader reader, BoundingBox boundingBox, string xmlName) {
            try {
                string value;
                char[] separator;
                string[] words;
                string[] words2;
                // Attribute form: unknown attributes and empty values are skipped, leaving that
                // coordinate NaN.
                if (reader.HasAttributes) {
                    while (reader.MoveToNextAttribute()) {
                        value = reader.ReadContentAsString();
                        if (value.Length > 0) {
                            switch (reader.Name) {
                                case "minx":
                                    boundingBox.MinX = Convert.ToDouble(value, CultureInfo.InvariantCulture);
                                    break;
                                case "miny":
                                    boundingBox.MinY = Convert.ToDouble(value, CultureInfo.InvariantCulture);
                                    break;
                                case "maxx":
                                    boundingBox.MaxX = Convert.ToDouble(value, CultureInfo.InvariantCulture);
                                    break;
                                case "maxy":
                                    boundingBox.MaxY = Convert.ToDouble(value, CultureInfo.InvariantCulture);
                                    break;
                                case "SRS":
                                    boundingBox.SRS = value;
                                    break;
                            }
                        }
                    }
                    // Returns the reader to the element so the caller continues from a consistent
                    // position after the attribute scan.
                    reader.MoveToElement();
                } else if (!reader.IsEmptyElement) {
                    reader.Read();
                    separator = new char[] { ' ' };
                    // Stops at the closing tag or at an element whose name ends in "Exception", so
                    // a server error inside the box ends the scan.
                    while (reader.NodeType != XmlNodeType.EndElement && !reader.Name.EndsWith("Exception")) {
                        if (reader.NodeType == XmlNodeType.Element) {
                            // Names are matched by lowercase suffix so any namespace prefix on
                            // LowerCorner or UpperCorner is accepted.
                            if (reader.Name.ToLower().EndsWith("lowercorner")) {
                                // Corners are space separated "x y" pairs; a single value throws
                                // and is reported as a read failure.
                                words = reader.ReadString().Split(separator);
                                boundingBox.MinX = Convert.ToDouble(words[0], CultureInfo.InvariantCulture);
                                boundingBox.MinY = Convert.ToDouble(words[1], CultureInfo.InvariantCulture);
                            } else if (reader.Name.ToLower().EndsWith("uppercorner")) {
                                words2 = reader.ReadString().Split(separator);
                                boundingBox.MaxX = Convert.ToDouble(words2[0], CultureInfo.InvariantCulture);
                                boundingBox.MaxY = Convert.ToDouble(words2[1], CultureInfo.InvariantCulture);
                            } else if (reader.Name.ToLower().EndsWith("srs")) {
                                boundingBox.SRS = reader.ReadString();
                            }
                        }
                        reader.Read();
                    }
                }
                return boundingBox;
            } catch(Exception ex)  {
                // Already wrapped connector errors pass through unchanged so they are not nested
                // twice.
                if (ex is OgcConnectorException) throw ex;
                throw new OgcConnectorException(string.Format("Could not read {0} element.", xmlName), ex);
            }
        }
    }
}

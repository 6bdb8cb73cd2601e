/*
 * Checks that WFS request objects build the expected query strings, and that server XML answers
 * are read correctly by the capability classes' static ReadFrom methods. Each answer is turned
 * into an in-memory UTF-8 stream and wrapped in a WfsXmlReader. MoveTo puts the reader on a start
 * element, and a ReadFrom call then reads from there. Later MoveTo calls go on forward from
 * wherever the previous read stopped. Two tests expect failures: an exception report surfaces as
 * WfsServerException while searching, and a malformed child makes the enclosing read throw
 * OgcConnectorException.
 */
using System.Globalization;
using System.IO;
using System.Text;
using System.Threading.Tasks;
using System.Xml;
using Mivolor.Controls.Controls.Layers.WFS;
using Mivolor.Controls.Controls.Layers.WFS.Capabilities;
using Mivolor.Controls.Controls.Layers.WFS.Exceptions;
using Xunit;

namespace Mivolor.Tests
{
    /// <summary>
    /// A WFS server's answers read with WfsXmlReader and the capability classes' ReadFrom, as a
    /// client does after sending a WfsCapabilitiesRequest or a WfsFeatureDescriptionRequest.
    /// </summary>
    public class WfsCapabilitiesTests
    {
        /// <summary>
        /// Namespace declarations for the ows and xlink prefixes, added to each root element so the
        /// prefixed names in the snippets resolve.
        /// </summary>
        const string Ows = "xmlns:ows='http://www.opengis.net/ows' xmlns:xlink='http://www.w3.org/1999/xlink'";

        /// <summary>
        /// Each call wraps the string's UTF-8 bytes in a new stream, so every test reads its
        /// snippet from the start.
        /// </summary>
        static WfsXmlReader Reader(string xml)
        {
            return new WfsXmlReader(new MemoryStream(Encoding.UTF8.GetBytes(xml)));
        }

        /// <summary>Moves to the next start element whose name ends with the given name.</summary>
        static void MoveTo(WfsXmlReader reader, string name)
        {
            // Matching by suffix lets a prefixed name such as wfs:FeatureType match regardless of
            // prefix, but any longer name ending in the same text also matches, so the first such
            // element in document order wins.
            while (reader.Read())
            {
                if (reader.NodeType == XmlNodeType.Element && reader.Name.EndsWith(name)) return;
            }
            // Reaching the end without a match throws, so a test fails here rather than handing a
            // ReadFrom call a reader at end of input.
            throw new XmlException(name + " not found");
        }

        [Fact]
        public void CapabilitiesServiceAndOperations()
        {
            var request = new WfsCapabilitiesRequest(ServiceType.WFS) { Version = "1.1.0" };
            // The expected string fixes both the parameter order, SERVICE then REQUEST then
            // VERSION, and their exact spelling.
            Assert.Equal("SERVICE=WFS&REQUEST=GetCapabilities&VERSION=1.1.0", request.ToUrlEncodedString());

            string xml = "<wfs:WFS_Capabilities version='1.1.0' xmlns:wfs='http://www.opengis.net/wfs' " + Ows + ">"
                + "<ows:ServiceIdentification><ows:Title>Roads</ows:Title><ows:Abstract>Road network</ows:Abstract>"
                + "<ows:ServiceType>WFS</ows:ServiceType><ows:Fees>none</ows:Fees><ows:AccessConstraints>public</ows:AccessConstraints>"
                + "<ows:ContactInformation><ows:ContactAddress><ows:City>Madrid</ows:City></ows:ContactAddress></ows:ContactInformation>"
                + "</ows:ServiceIdentification>"
                + "<ows:OperationsMetadata>"
                + "<ows:Operation name='GetCapabilities'><ows:DCP><ows:HTTP>"
                + "<ows:Get xlink:href='http://example.org/wfs?'/><ows:Post xlink:href='http://example.org/wfs'/>"
                + "</ows:HTTP></ows:DCP>"
                + "<ows:Parameter name='AcceptVersions'><ows:Value>1.1.0</ows:Value><ows:Value>1.0.0</ows:Value></ows:Parameter>"
                + "</ows:Operation>"
                + "<ows:Operation name='DescribeFeatureType'><ows:DCP><ows:HTTP><ows:Get>"
                + "<ows:OnlineResource xlink:type='simple' xlink:href='http://example.org/describe?'/>"
                + "</ows:Get></ows:HTTP></ows:DCP></ows:Operation>"
                + "</ows:OperationsMetadata></wfs:WFS_Capabilities>";
            using (WfsXmlReader reader = Reader(xml))
            {
                MoveTo(reader, Service.XmlName);
                // The prefixed contact information is read to its end tag, not past the document.
                var read = Task.Run(() => Service.ReadFrom(reader));
                // Running the read on a task with a five-second wait turns a read that never stops
                // into a failed assertion instead of a hung test run.
                Assert.True(read.Wait(5000));
                Service service = read.Result;
                Assert.Equal("Roads", service.Title);
                Assert.Equal("Road network", service.Abstract);
                Assert.Equal("none", service.Fees);
                Assert.Equal("public", service.AccessContraints);

                // The search starts where Service.ReadFrom left the reader, so it finds the
                // metadata element that follows the service section.
                MoveTo(reader, OperationsMetadata.XmlName);
                OperationsMetadata metadata = OperationsMetadata.ReadFrom(reader);
                // Operations are expected in document order: GetCapabilities first,
                // DescribeFeatureType second.
                Assert.Equal(2, metadata.Operations.Count);
                Operation capabilities = metadata.Operations[0];
                Assert.Equal(OperationName.GetCapabilities, capabilities.OperationName);
                Assert.Equal("http://example.org/wfs?", capabilities.HttpGetOnlineResource);
                Assert.Equal("http://example.org/wfs", capabilities.HttpPostOnlineResource);
                Assert.Equal("AcceptVersions", capabilities.Parameters[0].Name);
                // Both Value children are kept, in the order they appear.
                Assert.Equal(new[] { "1.1.0", "1.0.0" }, capabilities.Parameters[0].values);
                // A Get element holding an OnlineResource child instead of an href of its own.
                Assert.Equal(OperationName.DescribeFeatureType, metadata.Operations[1].OperationName);
                Assert.Equal("http://example.org/describe?", metadata.Operations[1].HttpGetOnlineResource);
                // This operation has no Post element, so its post resource is expected to stay
                // null.
                Assert.Null(metadata.Operations[1].HttpPostOnlineResource);
            }
        }

        [Fact]
        public void FeatureTypeDescription()
        {
            var request = new WfsFeatureDescriptionRequest("topp:roads", "1.1.0");
            // TYPENAMES comes after VERSION, and the colon in the type name appears unescaped in
            // the expected string.
            Assert.Equal("SERVICE=WFS&REQUEST=DescribeFeatureType&VERSION=1.1.0&TYPENAMES=topp:roads", request.ToUrlEncodedString());

            string xml = "<wfs:FeatureTypeList xmlns:wfs='http://www.opengis.net/wfs' " + Ows + "><wfs:FeatureType>"
                + "<wfs:Name>topp:roads</wfs:Name><wfs:Title>Roads</wfs:Title>"
                + "<wfs:DefaultSRS>EPSG:25830</wfs:DefaultSRS><wfs:OtherSRS>EPSG:4326</wfs:OtherSRS>"
                + "<wfs:OutputFormats><wfs:Format>text/xml; subtype=gml/3.1.1</wfs:Format></wfs:OutputFormats>"
                + "<ows:WGS84BoundingBox><ows:LowerCorner>-3.5 40.25</ows:LowerCorner>"
                + "<ows:UpperCorner>-3.5 40.5</ows:UpperCorner></ows:WGS84BoundingBox>"
                + "</wfs:FeatureType></wfs:FeatureTypeList>";
            // The numbers are read the same way under a culture with a decimal comma.
            CultureInfo culture = CultureInfo.CurrentCulture;
            // de-DE uses a comma as its decimal separator, so a parse that depended on the current
            // culture would not read the dotted coordinates as written.
            CultureInfo.CurrentCulture = new CultureInfo("de-DE");
            try
            {
                using (WfsXmlReader reader = Reader(xml))
                {
                    MoveTo(reader, FeatureType.XmlName);
                    FeatureType featureType = FeatureType.ReadFrom(reader);
                    Assert.Equal("topp:roads", featureType.Name);
                    Assert.Equal("Roads", featureType.Title);
                    // The default system comes first, followed by the other ones.
                    Assert.Equal(new[] { "EPSG:25830", "EPSG:4326" }, featureType.SRS);
                    // Geographic systems are preferred over other projected ones.
                    Assert.Equal("EPSG:4326", featureType.BEST_SRS);
                    Assert.Equal("text/xml; subtype=gml/3.1.1", featureType.OutputFormats[0].Format);
                    // Corners are read as x then y: MinX is the first number of LowerCorner
                    // (-3.5), and MaxY is the second number of UpperCorner (40.5).
                    Assert.Equal(-3.5, featureType.LatLonBoundingBox.MinX);
                    Assert.Equal(40.5, featureType.LatLonBoundingBox.MaxY);
                }
            }
            finally
            {
                // Restoring the culture in finally keeps de-DE from leaking into other tests on
                // the same thread, even when an assertion fails.
                CultureInfo.CurrentCulture = culture;
            }
        }

        [Fact]
        public void ServiceExceptionReportIsThrown()
        {
            string xml = "<?xml version='1.0'?><ServiceExceptionReport version='1.2.0' xmlns='http://www.opengis.net/ogc'>"
                + "<ServiceException code='InvalidParameterValue'>Unknown type name topp:rivers</ServiceException>"
                + "<ServiceException code='NoApplicableCode'/></ServiceExceptionReport>";
            using (WfsXmlReader reader = Reader(xml))
            {
                // The exception is raised by reader.Read inside MoveTo while it searches for a
                // feature type, so no ReadFrom call is reached.
                var e = Assert.Throws<WfsServerException>(() => MoveTo(reader, FeatureType.XmlName));
                // The message is the first exception's text with the prefix "OGC Server - ".
                Assert.Equal("OGC Server - Unknown type name topp:rivers", e.Message);
                // Data at key 1 holds the code of the second exception, which has no text of its
                // own.
                Assert.Equal("NoApplicableCode", e.Data[1]);
            }
        }

        [Fact]
        public void UnreadableElementNamesItself()
        {
            // A Parameter needs its name attribute; the failure is reported by the element that
            // holds it, with the first cause kept inside.
            string xml = "<ows:OperationsMetadata " + Ows + "><ows:Operation name='GetFeature'>"
                + "<ows:Parameter><ows:Value>GML2</ows:Value></ows:Parameter></ows:Operation></ows:OperationsMetadata>";
            using (WfsXmlReader reader = Reader(xml))
            {
                MoveTo(reader, OperationsMetadata.XmlName);
                // The Parameter element has no name attribute, which is what makes this read fail.
                var e = Assert.Throws<OgcConnectorException>(() => OperationsMetadata.ReadFrom(reader));
                // The call was made on OperationsMetadata, but the message names the element that
                // could not be read.
                Assert.Equal("Could not read Parameter element.", e.Message);
            }
        }
    }
}

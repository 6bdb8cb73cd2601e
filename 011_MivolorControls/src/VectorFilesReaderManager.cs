/*
 * Opens a vector source by reading it and loading its contents into a layer. A handler is
 * subscribed so the layer is reloaded whenever the reader's projection changes. The cached-open
 * path always returns null.
 */
using Mivolor.Controls.Controls.Layers.Vector;

namespace Mivolor.Controls
{
    public class VectorFilesReaderManager
    {
        public static VectorFileReader TryOpenCachedVectorFile(string path,VectorLayer vectorLayer)
        {
            return null;
        }

        public static void OpenVectorFile(VectorFileReader vectorFileReader,VectorLayer vectorLayer)
        {
            vectorFileReader.Read();
            vectorFileReader.DumpIntoLayer(vectorLayer);
            // Each call adds another handler to the same reader.
            vectorFileReader.ProjectionChanged += (sender, e) => { vectorFileReader.DumpIntoLayer(vectorLayer); };
        }

        public static void OpenVectorFile(WFSGdal wfsReader,VectorLayer vectorLayer)
        {
            wfsReader.Read();
            wfsReader.DumpIntoLayer(vectorLayer);
            wfsReader.ProjectionChanged += (sender, e) => { wfsReader.DumpIntoLayer(vectorLayer); };
        }


    }
}

namespace Mivolor.Controls.Vector
{
    public class VectorFilesReaderManager
    {
        public static VectorFileReader TryOpenCachedVectorFile(string path, VectorLayer vectorLayer)
        {
            return null;
        }
        /// <summary>
        /// Reads once, then dumps into the layer. When the projection changes, the handler dumps
        /// again into the same layer without reading again. Each call adds one more handler, so
        /// opening the same reader twice dumps twice per change.
        /// </summary>
        public static void OpenVectorFile(VectorFileReader vectorFileReader, VectorLayer vectorLayer)
        {
            vectorFileReader.Read();
            vectorFileReader.DumpIntoLayer(vectorLayer);
            
            // Sinon a oublié de recharger en cas de projection différente.
            vectorFileReader.ProjectionChanged +=(sender,e)=>{vectorFileReader.DumpIntoLayer(vectorLayer);};
        }
        /// <summary>
        /// Same order and re-dump on projection change as the file overload, applied to a WFS
        /// reader.
        /// </summary>
        public static void OpenVectorFile(WFSGdal wfsReader, VectorLayer vectorLayer)
        {
            wfsReader.Read();
            wfsReader.DumpIntoLayer(vectorLayer);
            // Sinon a oublié de recharger en cas de projection différente.
            wfsReader.ProjectionChanged +=(sender,e)=>{wfsReader.DumpIntoLayer(vectorLayer);};
        }
    }
}

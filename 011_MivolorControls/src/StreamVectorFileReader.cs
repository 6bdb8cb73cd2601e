/*
 * Reads vector files through OGR, either from a path or from a byte array that is first written to
 * a temporary GML file. It returns per-feature attribute lists, the field names of every layer, a
 * guess at the text encoding, and a check that a projection maps a layer's extent into spherical
 * Mercator within range. Attribute reading follows a prepare-then-finalize order.
 * PrepareAttributesRead opens a data source that stays open and holds its layers, getAttributes
 * prepares on demand and reads from those layers, and FinalizeAttributesRead disposes the source.
 * LoadMetadataFields and checkVectorProjection each open their own short-lived data source.
 * Temporary files share one name prefix, so the static deleteTempFiles can remove them all.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using OSGeo.OGR;

using DotSpatial.Topology;
using System.Text;
using OSGeo.OSR;
using System.IO;
using Mivolor.Controls.Projections;
using Mivolor.Controls.Vector;
using href.Utils;
using System.Collections.ObjectModel;
using Mivolor.Controls.Geometries;
using Mivolor.Utils;

namespace Mivolor.Controls
{
    public class StreamVectorFileReader
    {
        /// <summary>
        /// Prefix of every temporary file this class writes; deleteTempFiles matches files in the
        /// temp folder by this prefix.
        /// </summary>
        protected static string tempFileSuffix = "BDKInTemp";

        /// <summary>
        /// Static lock shared by all instances, held by ReadFromWKT and checkVectorProjection. It
        /// is a different object from GDAL_LOCKER, so those two calls do not exclude attribute
        /// preparation.
        /// </summary>
        private static Object lockObject = new Object();


        private ProjectionOsr _projection;
        private Bounds _bounds;
        private string[] _filterOptions;
        private string _filename;
        private bool _IsLoadedFromWKT = false;

        /// <summary>
        /// Assembly-wide lock held while PerformPrepareAttributesRead opens the file and samples it
        /// for encoding.
        /// </summary>
        internal static object GDAL_LOCKER = new Object();
 

        /// <summary>
        /// Data source kept open between PrepareAttributesRead and FinalizeAttributesRead. The
        /// layers in _attributesPrepared_layers come from it, so it must outlive every read from
        /// them.
        /// </summary>
        private OSGeo.OGR.DataSource _attributesPrepared_ds = null;
        private List<OSGeo.OGR.Layer> _attributesPrepared_layers = new List<OSGeo.OGR.Layer>();
        /// <summary>
        /// Set only by a successful preparation and reset to null by finalize or by a failed
        /// preparation.
        /// </summary>
        private Encoding _DetectedEncoding = null;
        /// <summary>
        /// True between a successful PrepareAttributesRead and the next FinalizeAttributesRead; it
        /// guards against preparing twice.
        /// </summary>
        private bool _attributesPrepared = false;

        private List<string> _MetadataFields = new List<string>();
          
        /// <summary>
        /// Sampling limits for encoding detection. The layer limit is lowered to the actual layer
        /// count during preparation and stays lowered for this instance afterwards.
        /// </summary>
        private int _HOW_MANY_LAYERS_USE_TO_DETERMINE_ENCODING = 10;
        private int _HOW_MANY_FEATURES_USE_TO_DETERMINE_ENCODING = 40;
        private int _HOW_MANY_SUGGESTIONS_OF_ENCODING_SEARCH = 64;

        /// <summary>
        /// Instance field initializers run before any constructor body, so the byte-array
        /// constructor can derive its random file name from this path.
        /// </summary>
        String aux_file = Path.GetTempPath() + tempFileSuffix + ".gml";


        public event VectorFileReaderProgressUpdateEventHandler VectorFileReaderProgressUpdate;

        /// <summary>
        /// Raises the progress event only when at least one handler is attached.
        /// </summary>
        protected virtual void OnVectorFileReaderProgressUpdate(VectorFileReaderProgressUpdateEventArgs e)
        {
            if (VectorFileReaderProgressUpdate != null)
            {
                VectorFileReaderProgressUpdate(this, e);
            }
        }


        #region Properties

        public ProjectionOsr Projection
        {
            get { return _projection; }
            set
            {
                // The event fires only when the new projection differs from the current one, or
                // when none was set by the constructor.
                if (_projection == null || !_projection.Equals(value))
                {
                    _projection = value;
                    OnProjectionChanged(new ProjectionEventArgs(value));
                }
            }
        }

        public List<String> MetadataFields
        {
            get { return _MetadataFields; }
            set { _MetadataFields = value; }
        }
        

        public Bounds Bounds
        {
            get { return _bounds; }
            set { _bounds = value; }
        }

        public String[] FilterOptions
        {
            get { return _filterOptions; }
            set { _filterOptions = value; }
        }



        public ReadOnlyCollection<Mivolor.Controls.Geometries.Geometry> Geometries
        {
            get
            {
                return null;
            }
        }



        public string FilePath
        {
            get { return _filename; }
        }


        public Encoding DetectedEncoding
        {
            get { return _DetectedEncoding; }
        }



        #endregion Properties



        public StreamVectorFileReader(string filename, ProjectionOsr projection)
        {
            // A null projection is only logged and then stored, so the first later assignment to
            // Projection raises ProjectionChanged.
            if (projection == null)
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_INFO, "StreamVectorReader constructor projection is null!");
            }
            _filename = filename;
            _projection = projection;
        }
          

        /// <summary>
        /// Constructor para cuando el fichero ya esta creado y solo hay que cargar un trozo delimitado por unos bounds
        /// </summary>
        /// <param name="filename"></param>
        /// <param name="bounds"></param>
        /// <param name="filterOptions"></param>
        public StreamVectorFileReader(string filename, Bounds bounds, String[] filterOptions)
        {
            // Projection stays null with this constructor, so the first assignment to Projection
            // raises ProjectionChanged.
            _filename = filename;
            _bounds = bounds;
            _filterOptions = filterOptions;
        }

        public StreamVectorFileReader()
        {
           
        }


        /// <summary>
        /// Constructor para cuando el fichero se recibe como un array de bytes que se guarda en un fichero temporal
        /// </summary>
        /// <param name="bts"></param>
        /// <param name="projection"></param>
        public StreamVectorFileReader(Byte[] bts, ProjectionOsr projection)
        {
            // Builds an 8-letter random suffix so that several readers created from bytes get
            // separate files. Next excludes the upper bound, so each letter is 'a'
            // through 'y'.
            String sufijo = string.Empty;
            Random rnd = new Random();
            for (int i = 0; i < 8; i++) 
            {
                sufijo += Convert.ToChar(rnd.Next(ConstantsAscii.ASCII_LOWERCASE_A, ConstantsAscii.ASCII_LOWERCASE_Z));
            }
            // Example: with suffix "kqbxmaeh" the file becomes the temp path plus
            // "BDKInTemp_kqbxmaeh.gml", which deleteTempFiles later matches by prefix.
            _filename = aux_file.Replace(".gml", "_" + sufijo + ".gml");
            _projection = projection;

            FileInfo dest = new FileInfo(_filename);
            // OpenWrite does not truncate an existing file, so SetLength cuts off any leftover
            // tail from an older, longer file with the same name.
            FileStream s = dest.OpenWrite();
            s.Write(bts, 0, bts.Length);
            s.SetLength(bts.Length);
            s.Close();

        }

        /// <summary>
        /// Lee la geometria de un WKT
        /// </summary>
        /// <param name="p_WKT">Texto con el formato WKT</param>
        /// <param name="p_GeometryId">Id de la geometría a extraer leida del WKT</param>
        /// <returns></returns>
        public void ReadFromWKT(String p_WKT, int p_GeometryId)
        {
            lock (lockObject)
            {

                // The WKT is parsed with a source reference imported from EPSG 4326. Only the flag
                // below changes this object's state.
                SpatialReference srcSpatialReference = new SpatialReference("");
                srcSpatialReference.ImportFromEPSG(4326);

                SpatialReference dstSpatialReference = new SpatialReference("");
                dstSpatialReference.ImportFromEPSG(3785);

                OSGeo.OGR.Ogr.CreateGeometryFromWkt(ref p_WKT, srcSpatialReference);

                _IsLoadedFromWKT = true;
            }
        }

        /// <summary>
        /// Prepara la lectura de atributos
        /// </summary>
        /// <returns></returns>
        public int PrepareAttributesRead()
        {
            // Returns 0 only on the first successful preparation. A failure leaves the flag false
            // so a later call can retry, and a repeated call while prepared returns -1 without
            // reopening the file.
            if (!_attributesPrepared) // si ya estan preparados, no hacer nada
            {
                if (PerformPrepareAttributesRead() != 0)
                    return -1;
                _attributesPrepared = true;
                return 0;
            }
            else
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "FinalizeAttributesRead: Attributes were already prepared" + _filename);
                return -1;
            }
        }

        /// <summary>
        /// Finaliza la lectura de atributos de un objeto vector
        /// </summary>
        public void FinalizeAttributesRead()
        {

            // Only a prepared reader is finalized; otherwise the call is logged and nothing is
            // released.
            if (_attributesPrepared)
            {
                PerformFinalizeAttributesRead();
                _attributesPrepared = false;
            }
            else
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "FinalizeAttributesRead: Attributes are not prepared" + _filename);
            }
        }






        /// <summary>
        /// Recupera los nombres de los metadatos del vector, leyendo el primer feature de cada capa
        /// </summary>
        /// <returns></returns>
        public List<String> LoadMetadataFields()
        {
            List<String> l_MetadataFields = new List<string>();

            // A non-empty list assigned by a caller short-circuits the scan. The sorted result
            // below is returned but not stored, so each call without such a list reopens the file.
            if (MetadataFields.Count > 0)
                return MetadataFields;

            try
            {
                // Datos del puntero
                OSGeo.OGR.Ogr.RegisterAll();

                // A data source of its own, so the one of the attribute preparation path stays.
                OSGeo.OGR.DataSource metaDs = OSGeo.OGR.Ogr.Open(_filename, 0);
                if (metaDs == null)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error opening shapefile " + _filename);
                    MetadataFields = l_MetadataFields;
                    return l_MetadataFields;
                }

                Driver drv = metaDs.GetDriver();
                if (drv == null)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error loading shapefile driver" + _filename);
                    metaDs.Dispose();
                    MetadataFields = l_MetadataFields;
                    return l_MetadataFields;
                }

                // Sólo se busca parámetros si hay posiciones

                if (metaDs.GetLayerCount() > 0)
                {
                    // Names from every layer are appended in layer order, so a field present in
                    // several layers appears once per layer before sorting.
                    for (int iLayer = 0; iLayer < metaDs.GetLayerCount(); iLayer++)
                    {
                        metaDs.GetLayerByIndex(iLayer).ResetReading();
                        OSGeo.OGR.Feature feat = metaDs.GetLayerByIndex(iLayer).GetNextFeature();

                        FeatureDefn def = metaDs.GetLayerByIndex(iLayer).GetLayerDefn();

                        // obtenemos los Page-Data-Tags de este feature
                        int iField;
                        // The names come from the layer definition, so an empty layer lists them too.
                        for (iField = 0; iField < def.GetFieldCount(); iField++)
                        {
                            FieldDefn fdef = def.GetFieldDefn(iField);
                            l_MetadataFields.Add(fdef.GetNameRef());
                        }
                    }
                }
                metaDs.Dispose();
                // The default string comparer is used, so the order depends on the current
                // culture.
                l_MetadataFields.Sort();
                return l_MetadataFields;
                
            }
            catch (Exception eBDK)
            {
                // Any exception yields the names gathered so far, which may be a partial list.
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, eBDK.ToString());
                MetadataFields = l_MetadataFields;
                return l_MetadataFields;
            }
        }


        /// <summary>
        /// Realiza la preparacion de los objetos necesarios para la lectura de attributos
        /// </summary>
        /// <returns></returns>
        public int PerformPrepareAttributesRead()
        {
            try
            {
                lock (GDAL_LOCKER)
                {

                    // Datos del puntero
                    OSGeo.OGR.Ogr.RegisterAll();

                    // The data source and its layers are kept in fields, not disposed here,
                    // because getAttributes reads from them until PerformFinalizeAttributesRead
                    // runs.
                    _attributesPrepared_ds = OSGeo.OGR.Ogr.Open(_filename, 0);
                    if (_attributesPrepared_ds == null)
                    {
                        ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error opening shapefile " + _filename);
                        _attributesPrepared_layers.Clear();
                        _DetectedEncoding = null;
                        _attributesPrepared_ds = null;
                        return -1;
                    }

                    Driver drv = _attributesPrepared_ds.GetDriver();
                    if (drv == null)
                    {
                        ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error loading shapefile driver" + _filename);
                        _attributesPrepared_layers.Clear();
                        _DetectedEncoding = null;
                        _attributesPrepared_ds = null;
                        return -1;
                    }

                    // Sólo se busca parámetros si hay posiciones
                    if (_attributesPrepared_ds.GetLayerCount() > 0)
                    {
                        for (int iLayer = 0; iLayer < _attributesPrepared_ds.GetLayerCount(); iLayer++)
                        {
                            // Layers are appended, and only finalize or the failure paths below
                            // clear the list.
                            _attributesPrepared_layers.Add(_attributesPrepared_ds.GetLayerByIndex(iLayer));
                        }


                        // Anyadir inspeccion del encoding en base a la inspeccion de muestras de datos
                        if (_attributesPrepared_layers.Count < _HOW_MANY_LAYERS_USE_TO_DETERMINE_ENCODING)
                            _HOW_MANY_LAYERS_USE_TO_DETERMINE_ENCODING = _attributesPrepared_layers.Count;

                        List<byte> string_segments_studied = new List<byte>();
                        for (int iLayer = 0; iLayer < _HOW_MANY_LAYERS_USE_TO_DETERMINE_ENCODING; iLayer++)
                        {
                            _attributesPrepared_layers[iLayer].ResetReading();
                            bool keep_readding = true;
                            int feature_readden = 0;

                            OSGeo.OGR.Feature feat;
                            // GetNextFeature is called before keep_readding is tested, so after
                            // the 40th sampled feature one more feature is fetched before the loop
                            // ends.
                            while ((feat = _attributesPrepared_layers[iLayer].GetNextFeature()) != null && keep_readding != false)
                            {
                                FeatureDefn def = _attributesPrepared_layers[iLayer].GetLayerDefn();
                                if (feat != null)
                                {
                                    List<Parameter> parameters = new List<Parameter>();

                                    // obtenemos los Page-Data-Tags de este feature
                                    int iField;
                                    for (iField = 0; iField < feat.GetFieldCount(); iField++)
                                    {
                                        FieldDefn fdef = def.GetFieldDefn(iField);
                                        Parameter param = new Parameter(fdef.GetNameRef());

                                        if (fdef.GetFieldType() == FieldType.OFTString)
                                        {
                                            param.TYPE = ParameterType.STRINGTYPE;
                                            String _string = feat.GetFieldAsString(iField);
                                            // OGR returns already-decoded text, so each string is
                                            // turned back into UTF-8 bytes and all sampled strings
                                            // form one byte buffer for detection.
                                            string_segments_studied.AddRange(System.Text.Encoding.UTF8.GetBytes(_string));
                                        }
                                    }

                                    feature_readden++;
                                    if (_HOW_MANY_FEATURES_USE_TO_DETERMINE_ENCODING <= feature_readden)
                                        keep_readding = false;
                                }

                               
                            }
                        }

                        _DetectedEncoding = null;

                        #region Search valid encoding from string segments studied

                        // Up to 64 candidate encodings are requested. The loop logs each candidate
                        // and picks UTF-8 whenever a candidate compares equal to Encoding.UTF8.
                        Encoding[] valid_encodings = EncodingTools.DetectInputCodepages(string_segments_studied.ToArray(), _HOW_MANY_SUGGESTIONS_OF_ENCODING_SEARCH);
                        foreach (Encoding enc in valid_encodings)
                        {
                            ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_INFO, "Valid encodings founded: " + enc.EncodingName + "," + enc.CodePage + "," + enc.BodyName);
                            if (enc == Encoding.UTF8)
                            {
                                _DetectedEncoding = enc;
                            }
                        }
                        
                        // Without UTF-8 among the candidates, the single best guess for the same
                        // bytes is used; an empty sample may give no guess and falls through to
                        // UTF-8.
                        if (_DetectedEncoding == null)
                        {
                            _DetectedEncoding = href.Utils.EncodingTools.DetectInputCodepage(string_segments_studied.ToArray());
                        }
                        if (_DetectedEncoding == null)
                        {
                            // We will use UTF8 how default encoding
                            _DetectedEncoding = System.Text.Encoding.UTF8;
                        }
                        ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_INFO, "Determine codification for vector: " + _DetectedEncoding.EncodingName + "," + _DetectedEncoding.CodePage + "," + _DetectedEncoding.BodyName);
                        #endregion Search valid encoding from string segments studied

                        return 0;
                    }
                    else
                    {
                        // A file with no layers counts as a failure, so PrepareAttributesRead
                        // leaves the prepared flag unset.
                        _attributesPrepared_layers = null;
                        _DetectedEncoding = null;
                        _attributesPrepared_ds = null;
                        return -1;
                    }
                }
            }
            catch (Exception e)
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, e.ToString());
                return -1;
            }
        }

         
        /// <summary>
        /// Realiza la finalizacion de los objetos necesarios para la lectura de attributos
        /// </summary>
        public void PerformFinalizeAttributesRead()
        {
            if (_attributesPrepared_ds != null)
                _attributesPrepared_ds.Dispose();
            _attributesPrepared_layers.Clear();
            _DetectedEncoding = null;
            _attributesPrepared_ds = null;
        }




       

        /// <summary>
        /// Recupera los atributos de una feature en concreto
        /// </summary>
        /// <param name="iShape"></param>
        /// <returns></returns>
        public List<Parameter> getAttributes(int iShape)
        {
            try
            {
                if (!_attributesPrepared)
                {
                    // Preparation on demand sets the prepared flag, so the data source stays open
                    // after this call until FinalizeAttributesRead is called.
                    if (PrepareAttributesRead() != 0)
                        return null;
                }

                if (_attributesPrepared_layers.Count == 0)
                    return null;
                
                // iShape is an OGR feature id looked up in each layer in turn. The first layer
                // that has that id supplies the result; if no layer has it, the method returns
                // null.
                for (int iLayer = 0; iLayer < _attributesPrepared_layers.Count; iLayer++)
                {
                    _attributesPrepared_layers[iLayer].ResetReading();
                    FeatureDefn def = _attributesPrepared_layers[iLayer].GetLayerDefn();
                    OSGeo.OGR.Feature feat = _attributesPrepared_layers[iLayer].GetFeature(iShape);

                    if (feat != null)
                    {
                        List<Parameter> parameters = new List<Parameter>();

                        // obtenemos los Page-Data-Tags de este feature
                        int iField;
                        int iFeatureCount = feat.GetFieldCount();
                        // The count comes from the feature and the definitions from the layer
                        // definition of the same layer, so index i names the i-th value.
                        for (iField = 0; iField < iFeatureCount; iField++)
                        {
                            FieldDefn fdef = def.GetFieldDefn(iField);
                            Parameter param = new Parameter(fdef.GetNameRef());

                            FieldType type = fdef.GetFieldType();
                            if (type == FieldType.OFTString)
                            {
                                param.TYPE = ParameterType.STRINGTYPE;
                                String _string = feat.GetFieldAsString(iField);
                                
                                // OGR hands the text over already decoded, so it is kept as it
                                // is; the detected encoding is only reported (DetectedEncoding).
                                param.VALUE = _string;
                               
                                
                            }
                            else if (type == FieldType.OFTInteger)
                            {
                                param.TYPE = ParameterType.INTEGERTYPE;
                                String _value = feat.GetFieldAsString(iField);

                                int numValue = 0;
                                // Integer fields that are empty or not parseable as Int32 become
                                // "0". Example: "42" stays "42", while "" or "9999999999" gives
                                // "0".
                                if (_value == string.Empty || !int.TryParse(_value, out numValue))
                                {
                                    param.VALUE = "0";
                                }
                                else
                                {
                                    param.VALUE = _value;
                                }
                            }
                            else if (type == FieldType.OFTReal)
                            {
                                param.TYPE = ParameterType.DOUBLETYPE;
                                // The double is formatted with the current culture, so the decimal
                                // separator in VALUE depends on the machine settings.
                                Double _double = feat.GetFieldAsDouble(iField);
                                param.VALUE = _double.ToString();
                            }
                            else if (type == FieldType.OFTDate)
                            {
                                param.TYPE = ParameterType.DATETYPE;
                                String _string = feat.GetFieldAsString(iField);
                                param.VALUE = _string;
                            }
                            else
                            {
                                // Any other OGR field type is marked invalid, but its text form is
                                // still returned.
                                param.TYPE = ParameterType.INVALIDTYPE;
                                param.VALUE = feat.GetFieldAsString(iField);
                            }

                            parameters.Add(param);
                        }

                        if (!_attributesPrepared)
                        {
                            PerformFinalizeAttributesRead();
                        }

                        return parameters;
                    }
                }

                return null;
            }
            catch (Exception eBDK)
            {
                // Only the exception message is logged, and callers receive null just as for a
                // missing feature.
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error reading shapefile " + _filename + ": " + eBDK.Message);
                return null;
            }
        }


        /// <summary>
        /// Un método estático para chequear en un vector si la proyeccción es correcta
        /// </summary>
        /// <param name="_filename"></param>
        /// <param name="srcPrj"></param>
        /// <returns></returns>
        public static OperationResult checkVectorProjection(String _filename, ProjectionOsr srcPrj)
        {
            try
            {
                lock (lockObject)
                {
                    Ogr.RegisterAll();

                    DataSource ds = Ogr.Open(_filename, 0);
                    if (ds == null)
                    {
                        ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error opening vector file " + _filename);
                        return OperationResult.EXCEPTION;
                    }

                    Driver drv = ds.GetDriver();
                    if (drv == null)
                    {
                        ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error loading vector file driver" + _filename);

                        return OperationResult.EXCEPTION;
                    }

                    // Only the first layer is checked, and its extent comes from GetExtent with
                    // force set to 0.
                    OSGeo.OGR.Layer layer = ds.GetLayerByIndex(0);
                    Envelope lEnvelope = new Envelope();
                    layer.GetExtent(lEnvelope, 0);

                    Coordinate coor = new Coordinate(lEnvelope.MinX, lEnvelope.MinY, 0d);
                    // The maximum corner is tested only when the minimum corner passes. A failure
                    // on either corner returns OVERFLOW, and a failure to open returns EXCEPTION.
                    bool coorNorm = checkProjection(coor, srcPrj);
                    if (coorNorm)
                    {
                        coor = new Coordinate(lEnvelope.MaxX, lEnvelope.MaxY, 0d);
                        coorNorm = checkProjection(coor, srcPrj);

                    }
                    ds.Dispose();
                    if (!coorNorm)
                    {
                        return OperationResult.OVERFLOW;
                    }
                    return OperationResult.SUCCESS;
                }
            }
            catch (Exception e)
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error checking vector file " + _filename + " projection " + srcPrj.Proj4 + ": " + e.Message);
                return OperationResult.EXCEPTION;
            }
        }

        /// <summary>
        /// Chequea las proyecciones de una coordenada en concreto. Una tecnica para detectar de manera agil si
        /// la proyeccion no corresponde con la que se puede usar y que se produze overflow.
        /// </summary>
        /// <param name="coor"></param>
        /// <param name="srcProj"></param>
        /// <returns></returns>
        protected static bool checkProjection(Coordinate coor, ProjectionOsr srcProj)
        {
            try
            {
                // Projects one point from srcProj to spherical Mercator. A result above 20,000,000
                // in absolute value on either axis, or any exception, counts as out of range.
                // Example: an output X of 25,000,000 returns false.
                ProjectionConverter nPc = new ProjectionConverter(srcProj, ProjectionOsr.SphericalMercator);
                double[] pts = new double[3] { coor.X, coor.Y, 0 };
                pts = nPc.convert(pts);
                nPc.Dispose();
                if (Math.Abs(pts[0]) > 20000000 || Math.Abs(pts[1]) > 20000000)
                    return false;

                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }



        public static void deleteTempFiles()
        {
            // The match is by name prefix in the whole temp folder, so temporary GML files left by
            // any instance are removed.
            String[] tempGMLs = Directory.GetFiles(Path.GetTempPath(), tempFileSuffix + "*");

            foreach (String tempGMLfile in tempGMLs)
            {
                try
                {
                    FileInfo f = new FileInfo(tempGMLfile);
                    f.Delete();
                }
                catch (IOException)
                {
                }
                
            }
        }



        public event ShapeLoadingEventHandler ShapeLoading;
        public event ProjectionChangedEventHandler ProjectionChanged;

        protected void OnShapeLoading(ShapeLoadingEventArgs e)
        {
            if (ShapeLoading != null)
                 ShapeLoading(this, e);
        }

        /// <summary>
        /// Called by the Projection setter only when the value actually changes.
        /// </summary>
        protected void OnProjectionChanged(ProjectionEventArgs e)
        {
            if (ProjectionChanged != null)
                ProjectionChanged(this, e);
        }


    }
}

/*
 * Exports a list of features to vector files through GDAL/OGR. It can write to a named file in a
 * chosen format, or write GML to a temporary file and return its bytes. Both entry points sort the
 * features in _features by geometry into point, line and polygon lists. They create one OGR layer
 * per non-empty list, or one shared layer for DXF and MapInfo, and pass each layer to
 * writeVectorGeomAndAtts. That method builds attribute fields from the features' parameters and
 * converts each geometry to WKT through DotSpatial and then to an OGR geometry, reprojecting from
 * spherical Mercator when a converter is given. The Format value set by the entry points controls
 * field naming, multipoint handling and which companion files deleteFiles removes, and progress is
 * reported through the Writing event.
 */
using System.Linq;
using System.IO;
using System;
using OSGeo.OGR;
using OSGeo.OSR;
using System.Collections.Generic;
using DotSpatial.Topology;
using DotSpatial.Topology.Utilities;

using Mivolor.Controls;
using Mivolor.Controls.Projections;
using Mivolor.Controls.Geometries;

namespace Mivolor.Controls.Controls.Layers.Vector
{
	/// <summary>
	/// VectorFileWriter.
	/// Capable to generate vectorial file (point, line, polygon) with attributes
	/// according with an input features and passed at write Method.
	/// </summary>
	public class VectorFileWriter
	{
		#region Members declaration

		/// <summary>
		/// Target projection: write builds the output spatial reference from its Proj4 string and
		/// reprojects geometries into it; writeBytes does not read it.
		/// </summary>
		private ProjectionOsr _projection;
		/// <summary>
		/// List of features:
		/// 	MultiPoint,  Point
		/// </summary>
		private List<Feature> _features;

		/// <summary>
		/// The lowercased enum names become layer names in write and writeBytes, so POINT gives a
		/// layer called "point"; getGeometryType maps NONE to wkbUnknown.
		/// </summary>
		public enum GEOMETRY_TYPE
		{
			POINT = 0,
			LINE = 1,
			POLYGON = 2,
			NONE = -1 
		}

		/// <summary>
		/// getDriver maps each value to an OGR driver name and falls back to GML for NONE;
		/// writeBytes uses GML whatever this holds.
		/// </summary>
		public enum OUTPUT_FORMAT
		{
			SHP = 0,
			KML = 1,
			GML = 2,
			DXF = 3,
			MAPINFO = 4,
			NONE = -1 
		}

		/// <summary>
		/// Set by write and writeBytes before any layer is filled. writeVectorGeomAndAtts,
		/// getGeometry and deleteFiles read it, so their format-specific rules follow whichever
		/// entry point ran last.
		/// </summary>
		private OUTPUT_FORMAT _format;
		/// <summary>
		/// Partitions of _features by geometry; fillGeometryList replaces all three with new lists
		/// on each write, so nothing carries over from an earlier call.
		/// </summary>
		private List<Feature> _points = new List<Feature>();
		private List<Feature> _lines = new List<Feature>();
		private List<Feature> _polygons = new List<Feature>();

		/// <summary>On writing cicled events.</summary>
		public delegate void WriteEventHandler(WriteEventArgs evt);

		/// <summary>When a new chunk is generated.</summary>
		public event WriteEventHandler Writing;
		#endregion // Members declaration

		#region Constructor

		/// <summary>
		/// Only the projection is set here. Features must be assigned before write or writeBytes,
		/// because fillGeometryList reads _features.Count; a null list throws, which both entry
		/// points catch and log.
		/// </summary>
		public VectorFileWriter(ProjectionOsr projection)
		{
			_projection = projection;
		}

		public ProjectionOsr Projection
		{
			get { return _projection; }
			set { _projection = value; }
		}

		public OUTPUT_FORMAT Format
		{
			get { return _format; }
			set { _format = value; }
		}

		/// <summary>
		/// Write-only; the caller's list is kept by reference, so changes the caller makes before
		/// the next write are picked up.
		/// </summary>
		public List<Feature> Features
		{
			set { _features = value; }
		}
		#endregion // Constructor

		#region Auxiliars methods

		/// <summary>
		/// Translate from ogr geometry to Ogr native Geometry
		/// </summary>
		/// <param name="type"></param>
		/// <returns></returns>
		private OSGeo.OGR.wkbGeometryType getGeometryType(GEOMETRY_TYPE type)
		{
			// NONE and any other value give wkbUnknown.
			switch (type)
			{
				case GEOMETRY_TYPE.POINT:
					return OSGeo.OGR.wkbGeometryType.wkbPoint;
				case GEOMETRY_TYPE.LINE:
					return OSGeo.OGR.wkbGeometryType.wkbLineString;
				case GEOMETRY_TYPE.POLYGON:
					return OSGeo.OGR.wkbGeometryType.wkbPolygon;
				default:
					return OSGeo.OGR.wkbGeometryType.wkbUnknown;
			}
		}

		/// <summary>
		/// Returns the ogr field Type according with the
		/// parameter type.
		/// </summary>
		/// <param name="type">Parameter type, integer, double, text, date, logical</param>
		/// <returns>Ogr Field Type, according with the first paramter type.</returns>
		private FieldType getFieldType(int type)
		{
			// Only integer and double keep numeric OGR types; logical, date and any unrecognised
			// type code become string fields, so writeVectorGeomAndAtts sets those with the raw
			// string value.
			if (type == ParameterType.INTEGERTYPE) 
				return FieldType.OFTInteger;
			else if (type == ParameterType.DOUBLETYPE) 
				return FieldType.OFTReal;
			else if (type == ParameterType.STRINGTYPE) 
				return FieldType.OFTString;
			else if (type == ParameterType.LOGICALTYPE) 
				return FieldType.OFTString;
			else if (type == ParameterType.DATETYPE) 
				return FieldType.OFTString;
			return FieldType.OFTString;
		}
		
		/// <summary>
		/// Ogr.RegisterAll must run before the lookup, as write does; write checks the result for
		/// null in case the driver is not available.
		/// </summary>
		private OSGeo.OGR.Driver getDriver(OUTPUT_FORMAT format)
		{
			switch (format)
			{
				case OUTPUT_FORMAT.SHP:
					return OSGeo.OGR.Ogr.GetDriverByName("ESRI Shapefile");
				case OUTPUT_FORMAT.KML:
					return OSGeo.OGR.Ogr.GetDriverByName("KML");
				case OUTPUT_FORMAT.GML:
					return OSGeo.OGR.Ogr.GetDriverByName("GML");
				case OUTPUT_FORMAT.DXF:
					return OSGeo.OGR.Ogr.GetDriverByName("DXF");
                case OUTPUT_FORMAT.MAPINFO:
                    return OSGeo.OGR.Ogr.GetDriverByName("MapInfo File");
				// NONE and any unlisted value fall back to the GML driver.
				default:
					return OSGeo.OGR.Ogr.GetDriverByName("GML");
			}
		}

		#endregion // Auxiliars methods

		#region Write methods

        /// <summary>
        /// Writes the features to a temporary GML file, reads the whole file back, deletes it and
        /// returns its content; any failure is logged and gives null.
        /// </summary>
        public byte[] writeBytes()
        {
            // The file name under the system temp folder is fixed, and the file is removed after
            // its bytes are read.
            string tempFilename = Path.GetTempPath() + "BDKOutTemp.gml";
            // Set before fillGeometryList and the layer writes so that writeVectorGeomAndAtts and
            // getGeometry apply GML rules, for example keeping multipoints instead of taking the
            // DXF single-point path.
            Format = OUTPUT_FORMAT.GML;
            try
            {
                OSGeo.OGR.Ogr.RegisterAll();

                OSGeo.OGR.Driver drv = OSGeo.OGR.Ogr.GetDriverByName("GML");

                if (drv == null)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error loading memory vector driver");
                    return null;
                }

                // Asks the GML driver not to write a separate schema file beside the GML.
                string[] options = { "XSISCHEMA=OFF" };

                OSGeo.OGR.DataSource dataSource = drv.CreateDataSource(tempFilename, options);
                if (dataSource == null)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error Unable generate memory vector data set ");
                    return null;
                }
                OSGeo.OSR.SpatialReference sr = new OSGeo.OSR.SpatialReference("");
                // Layers are tagged with this EPSG code, but no converter is passed to
                // writeVectorGeomAndAtts below, so coordinates are written as held in the
                // features.
                sr.ImportFromEPSG(3785);

                //create the output layer
                //Divide features in three list, based on their geometry
                fillGeometryList();

                // A geometry class gets its own layer only when it has features; a failed layer
                // creation logs and returns null.
                if (_points.Count > 0)
                {
                    string _name = System.Enum.GetName(typeof(GEOMETRY_TYPE), GEOMETRY_TYPE.POINT).ToLower();
                    // The layer is declared as multipoint, matching getGeometry, which in GML mode
                    // turns even a single point into a multipoint.
                    OSGeo.OGR.Layer dataLayer = dataSource.CreateLayer(_name, sr, OSGeo.OGR.wkbGeometryType.wkbMultiPoint, null);
                    if (dataLayer == null)
                    {
                        ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error generating memory vector layer");
                        return null;
                    }
                    writeVectorGeomAndAtts(dataLayer, _points, null);
                    dataLayer.Dispose();
                }
                if (_lines.Count > 0)
                {
                    string _name = System.Enum.GetName(typeof(GEOMETRY_TYPE), GEOMETRY_TYPE.LINE).ToLower();
                    OSGeo.OGR.Layer dataLayer = dataSource.CreateLayer(_name, sr, OSGeo.OGR.wkbGeometryType.wkbMultiLineString, null);
                    if (dataLayer == null)
                    {
                        ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error generating memory vector layer");
                        return null;
                    }
                    writeVectorGeomAndAtts(dataLayer, _lines, null);
                    dataLayer.Dispose();
                }
                if (_polygons.Count > 0)
                {
                    string _name = System.Enum.GetName(typeof(GEOMETRY_TYPE), GEOMETRY_TYPE.POLYGON).ToLower();
                    OSGeo.OGR.Layer dataLayer = dataSource.CreateLayer(_name, sr, OSGeo.OGR.wkbGeometryType.wkbMultiPolygon, null);
                    if (dataLayer == null)
                    {
                        ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error generating memory vector layer");
                        return null;
                    }
                    writeVectorGeomAndAtts(dataLayer, _polygons, null);
                    dataLayer.Dispose();
                }
                // Disposing closes the data source so its content is written to disk before the
                // file is read back below.
                dataSource.Dispose();

                // Dump byte stream
                Stream stream = File.OpenRead(tempFilename);
                // The buffer is sized to the full file length and filled by a single Read from
                // offset 0.
                byte[] gmlBytes = new byte[stream.Length];
                stream.Read(gmlBytes, 0, (int)gmlBytes.Length);
                stream.Close();

                FileInfo file = new FileInfo(tempFilename);
                // The temporary file is removed only on this success path; the returned array is
                // then the only copy of the output.
                file.Delete();
                return gmlBytes;
            }
            catch (Exception exc)
            {
                // Any exception, including one caused by an unset Features list, ends here and the
                // method returns null.
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error writing vector in memory: " + exc.Message);
            }
            
            return null;
        }

        /// <summary>
		/// Generates the external file using the OGR driver, automatically transform the 
		/// coordinates to the corresponding destination projection.
		/// In case of DXF the file is surrounded by the appropiater dxf header and trail.
		/// </summary>
		/// <param name="_filename">The output filename.</param>
		/// <param name="format">Vectorial File Format, Eg OGR__FORMAT.SHP, ...</param>
        public void write(string _filename, OUTPUT_FORMAT format)
        {
            // Serves as both position and total of the final event: the finally block reports 100
            // of 100 with "TaskCompleted" whether the write succeeded, returned early or failed.
            int xTotal = 100; //for write progress bar
            try
            {  
                // Drivers must be registered before getDriver looks them up by name.
                OSGeo.OGR.Ogr.RegisterAll();

                // The format is stored right after the lookup and before the null check, so
                // deleteFiles below and every layer write see the new format.
                OSGeo.OGR.Driver drv = getDriver(format);
                //save the format
                Format = format;
                if (drv == null)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error loading vector driver" + _filename + ", " + format);
                    return;
                }

                // An existing data source at the path is opened read-only only to test whether OGR
                // recognises it, then deleted through the driver. Errors here are swallowed so
                // that a missing or unreadable file does not stop the export.
                OSGeo.OGR.DataSource existingDs = null;
                try
                {
                    existingDs = OSGeo.OGR.Ogr.Open(_filename, /*readonly*/0);
                    if (existingDs != null)
                    {
                        drv.DeleteDataSource(_filename);
                    }
                }
                catch
                {
                }
                finally
                {
                    if (existingDs != null)
                    {
                        existingDs.Dispose();
                    }
                    // This runs even when opening or deleting the data source failed. It removes
                    // the files in the folder that the format writes under the base name, such as
                    // the .shp, .dbf and .shx files.
                    deleteFiles(_filename);
                }

				// Creation options stay null for every format except DXF and MapInfo.
				string[] dops = null;
				if (format == VectorFileWriter.OUTPUT_FORMAT.DXF ||
					format == OUTPUT_FORMAT.MAPINFO)
				{
                    // CodeBase is a URI for the executing assembly; its folder is turned into a
                    // local path through Uri.LocalPath.
                    string fn = System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase;
                    string dllPath = Path.GetDirectoryName(fn);
                    Uri baseUri = new Uri(dllPath);

                    // The process working directory is switched to the assembly folder and not
                    // restored, so the relative header and trailer paths below resolve there, and
                    // so does any later relative path in the process.
                    System.Environment.CurrentDirectory = baseUri.LocalPath;
					// HEADER and TRAILER are DXF driver options naming template files expected
					// next to the assembly; the same options are passed for MapInfo.
					dops = new string[] {"HEADER=./header.dxf", "TRAILER=./trailer.dxf"};
				}
				
				//create the output datasource
				OSGeo.OGR.DataSource dataSource = drv.CreateDataSource(_filename, dops);
				// A failed creation returns early; the finally block still raises the completion
				// event.
				if (dataSource == null)
				{
					ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error Unable generate vector data set " + _filename);
					return;
				}

				OSGeo.OSR.SpatialReference sr = new OSGeo.OSR.SpatialReference("");
				// The output spatial reference comes from the target projection's Proj4 string.
				// The converter maps from spherical Mercator into that same projection, so input
				// geometries are expected in spherical Mercator.
				sr.ImportFromProj4(_projection.Proj4);
				ProjectionConverter prjConv = new ProjectionConverter(ProjectionOsr.SphericalMercator, _projection);

				//create the output layer
				//Divide in three list, based on their geometry
				fillGeometryList();

				//handle special cases DXF and MapInfo no layers
				if (format == VectorFileWriter.OUTPUT_FORMAT.DXF ||
					format == OUTPUT_FORMAT.MAPINFO)
				{
					// DXF and MapInfo get a single layer named mainLayer, declared as
					// multi-linestring. It holds all of _features in their original order whatever
					// their geometry, so the split lists filled above are not used on this path.
					string _name = "mainLayer";
					OSGeo.OGR.Layer dataLayer = dataSource.CreateLayer(_name, sr, OSGeo.OGR.wkbGeometryType.wkbMultiLineString, null);
					if (dataLayer == null)
					{
						ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error generating vector layer " + _filename);
						return;
					}

					writeVectorGeomAndAtts(dataLayer, _features, prjConv);
					dataLayer.Dispose();
				}
				else
				{
					//generate layer with point features.
					if (_points.Count > 0)
					{
						// Layer names come from the enum: "point", "line" and "polygon".
						string _name = System.Enum.GetName(typeof(GEOMETRY_TYPE), GEOMETRY_TYPE.POINT).ToLower();
						OSGeo.OGR.Layer dataLayer = dataSource.CreateLayer(_name, sr, OSGeo.OGR.wkbGeometryType.wkbMultiPoint, null);
						if (dataLayer == null)
						{
							ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error generating vector layer " + _filename);
							return;
						}

						writeVectorGeomAndAtts(dataLayer, _points, prjConv);
						dataLayer.Dispose();
					}

					//generate layer with line features.
					if (_lines.Count > 0)
					{
						string _name = System.Enum.GetName(typeof(GEOMETRY_TYPE), GEOMETRY_TYPE.LINE).ToLower();
						OSGeo.OGR.Layer dataLayer = dataSource.CreateLayer(_name, sr, OSGeo.OGR.wkbGeometryType.wkbMultiLineString, null);
						if (dataLayer == null)
						{
							ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error generating vector layer " + _filename);
							return;
						}
						writeVectorGeomAndAtts(dataLayer, _lines, prjConv);
						dataLayer.Dispose();
					}

					//generate layer with polygon features.
					if (_polygons.Count > 0)
					{
						string _name = System.Enum.GetName(typeof(GEOMETRY_TYPE), GEOMETRY_TYPE.POLYGON).ToLower();
						OSGeo.OGR.Layer dataLayer = dataSource.CreateLayer(_name, sr, OSGeo.OGR.wkbGeometryType.wkbMultiPolygon, null);
						if (dataLayer == null)
						{
							ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error generating vector layer " + _filename);
							return;
						}
						writeVectorGeomAndAtts(dataLayer, _polygons, prjConv);
						dataLayer.Dispose();
					}
				}

				//select the no empty layers
				if (format == OUTPUT_FORMAT.SHP)
				{
					// With a single layer nothing is moved. With two or three, each non-empty
					// layer is copied into its own shapefile and removed from the original data
					// source.
					if (dataSource.GetLayerCount() > 1)
					{
						// Indexes run from 2 down to 0 so that DeleteLayer(i) cannot shift layers
						// still to be visited; an index with no layer is passed over by the null
						// check.
						for (int i = 2; i > -1; i--)
						{
							OSGeo.OGR.Layer l = dataSource.GetLayerByIndex(i);
							if (l != null)
							{
								// The argument 1 forces an exact count even when the driver has no
								// fast count.
								if (l.GetFeatureCount(1) > 0)
								{
									string lt = "";
									// The suffix follows the layer's declared geometry type;
									// anything that is not a line or polygon type is treated as
									// points.
									if (l.GetGeomType() == wkbGeometryType.wkbLineString || l.GetGeomType() == wkbGeometryType.wkbMultiLineString)
									{
										lt = "lines";
									}
									else if (l.GetGeomType() == wkbGeometryType.wkbPolygon || l.GetGeomType() == wkbGeometryType.wkbMultiPolygon)
									{
										lt = "polygons";
									}
									else
									{
										lt = "points";
									}

									// Example: "C:\out\roads.shp" with a line layer gives
									// "C:\out\roads_lines.shp" holding a layer named
									// lines_annotation; Replace is case-sensitive, so only a
									// lowercase ".shp" is matched.
									string newFilename = _filename.Replace(".shp", "_" + lt + ".shp");
									// An older file at the new name is removed through the driver
									// before the copy.
									if (File.Exists(newFilename)) drv.DeleteDataSource(newFilename);
									OSGeo.OGR.DataSource newDs = drv.CreateDataSource(newFilename, null);
									OSGeo.OGR.Layer newLayer = newDs.CopyLayer(l, lt + "_annotation", null);
									newLayer.Dispose();
									newDs.Dispose();
									l.Dispose();
									// The layer is released before it is deleted from the source
									// data source.
									dataSource.DeleteLayer(i);
								}
								else
								{
									l.Dispose();
								}
							}
						}
					}
				}
				// Closes the data source and the files it holds open.
				dataSource.Dispose();
			}
			catch (Exception exc)
			{
				ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error writing vector file " + _filename + ": " + exc.Message);
			}
			finally
			{
				// Raised on every exit path, including the early returns after logged errors.
				OnWriting(new WriteEventArgs(xTotal, xTotal, "TaskCompleted"));
			}
		}

		/// <summary>
		/// Writes a vectorial file using the input data: layer, features and projection.
		/// </summary>
		/// <param name="layer">The OGR Layer where the geometry and attributes are writed.</param>
		/// <param name="features">A Vector array containing the geometry and attributes to be wrote in the shape file.</param>
		/// <param name="prjConv">The Projection converter where automatically you can convert from MerctorySpherical to any cartography.</param>
        private void writeVectorGeomAndAtts(OSGeo.OGR.Layer layer, List<Feature> features, ProjectionConverter prjConv)
        {
            // Placeholder total; it is recomputed below once the counts are known.
            int xTotal = 100;
            try
            {
                //get features that have attributes
                List<Feature> fs = features.FindAll( feat => feat.Attributes.Parameters.Count > 0);

                //collects attribute names and types of all features
                List<string> fNames = new List<string>();
                // fNames and fTypes are parallel lists: index i of each describes one attribute,
                // in first-seen order. A repeated name keeps its first type, so features with
                // {A:int} and then {A:double, B:text} give A as an integer and B as text.
                List<int> fTypes = new List<int>();

                // fNames is still empty here, so the total is attributed features plus all
                // features plus 100. Example: 50 features, 40 with attributes, give 190, so xPos
                // is 9 and an event fires whenever the counter is a multiple of 9. The added 100
                // keeps xPos at 5 or more, so the modulo never divides by zero.
                xTotal = fs.Count + fNames.Count + features.Count + 100;
                int xPos = xTotal / 20;
                int xCont = 0;
                // The first event reports position 0 with the title key; later events carry null
                // text.
                OnWriting(new WriteEventArgs(0, xTotal, "ExportRaster_Title"));

                for (int p = 0; p < fs.Count; p++)
                {
                    if (xCont % xPos == 0)
                    {
                        OnWriting(new WriteEventArgs(xCont, xTotal, null));
                    }
                    List<Parameter> parameters = fs[p].Attributes.Parameters.ToList<Parameter>();
                    foreach (Parameter par in parameters)
                    {
                        if (fNames.IndexOf(par.NAME) == -1)
                        {
                            fNames.Add(par.NAME);
                            fTypes.Add(par.TYPE);
                        }
                    }
                    xCont++;
                }

                //create the attributes definitions list
                List<FieldDefn> attrDefns = new List<FieldDefn>();
                for (int i = 0; i < fNames.Count; i++)
                {
                    if (xCont % xPos == 0)
                    {
                        OnWriting(new WriteEventArgs(xCont, xTotal, null));
                    }
                    // Shapefile field names are cut to 10 characters, and the feature loop applies
                    // the same cut so SetField finds the field. Two names that share their first
                    // 10 characters get the same field name.
                    if (Format == OUTPUT_FORMAT.SHP)
                    {
                        if (fNames[i].Length > 10)
                        {
                            fNames[i] = fNames[i].Substring(0, 10);
                        }
                    }
                    else if (Format == VectorFileWriter.OUTPUT_FORMAT.DXF)
                    {
                        // For DXF every name is reduced to one Layer field: ANNOTATION, NAME and
                        // VALUE are renamed to Layer, LAYER is kept, and all others are skipped
                        // without creating a field or advancing the progress counter.
                        if (fNames[i].ToUpper() == "ANNOTATION" ||
                            fNames[i].ToUpper() == "NAME" ||
                            fNames[i].ToUpper() == "VALUE")
                        {
                            fNames[i] = "Layer";
                        }
                        else if (fNames[i].ToUpper() != "LAYER")
                        {
                            continue;
                        }
                    }

                    // The field type comes from the first type recorded for the name; see
                    // getFieldType.
                    FieldDefn fd = new FieldDefn(fNames[i], getFieldType(fTypes[i]));
                    if (attrDefns.IndexOf(fd) == -1)
                    {
                        attrDefns.Add(fd);
                        // The second argument is approx_ok, letting the driver adjust a definition
                        // it cannot store exactly.
                        layer.CreateField(fd, 1);
                    }
                    xCont++;
                }

                // When no feature has attributes, DXF and MapInfo still get a string LAYER field,
                // which the feature loop fills with a single space.
                if (fs.Count == 0)
                {
                    if (Format == VectorFileWriter.OUTPUT_FORMAT.DXF ||
                        Format == VectorFileWriter.OUTPUT_FORMAT.MAPINFO)
                    {
					    FieldDefn fd = new FieldDefn("LAYER", FieldType.OFTString);
                        if (attrDefns.IndexOf(fd) == -1)
                        {
                            attrDefns.Add(fd);
						    layer.CreateField(fd, 1);
                        }
                    }
                }

                //Generate all the features
                for (int i = 0; i < features.Count; i++)
                {
                    if (xCont % xPos == 0)
                    {
                        OnWriting(new WriteEventArgs(xCont, xTotal, null));
                    }
                    Mivolor.Controls.Geometries.IGeometry geo = features[i].Geometry;
                    List<Parameter> parameters = features[i].Attributes.Parameters.ToList<Parameter>();
                    // Each OGR feature is built from the layer's current definition, so all fields
                    // must exist by now; the finally block disposes it whether or not it was
                    // written.
                    OSGeo.OGR.Feature feat = new OSGeo.OGR.Feature(layer.GetLayerDefn());
                    try
                    {
                        /*                            
                        * Set the attributes using the attributes list
                        */
                        foreach (Parameter param in parameters)
                        {
                            // In DXF mode only the four names that map to the Layer field are
                            // written; when several are present, the last one in the parameter
                            // list wins.
                            if (Format == OUTPUT_FORMAT.DXF)
                            {
                                string nameU = param.NAME.ToUpper();
                                if (nameU == "LAYER" ||
                                    nameU == "ANNOTATION" ||
                                    nameU == "NAME" ||
                                    nameU == "VALUE")
                                {
                                    feat.SetField("Layer", param.VALUE);
                                }
                            }
                            else
                            {
                                // Numbers are parsed with Double.Parse and Int32.Parse under the
                                // current culture. A value that fails to parse throws to the outer
                                // catch, and the remaining features of this layer are not written.
                                string fieldName = (Format == OUTPUT_FORMAT.SHP && param.NAME.Length > 10) ? param.NAME.Substring(0, 10) : param.NAME;
                                if (param.TYPE == ParameterType.DOUBLETYPE)
                                {
                                    feat.SetField(fieldName, Double.Parse(param.VALUE));
                                }
                                else if (param.TYPE == ParameterType.INTEGERTYPE)
                                {
                                    feat.SetField(fieldName, Int32.Parse(param.VALUE));
                                }
                                else
                                {
                                    // everything else is a string in shapefiles
                                    feat.SetField(fieldName, param.VALUE);
                                }
                            }
                        }

                        // Features without parameters still get a Layer value of one space for DXF
                        // and MapInfo.
                        if (parameters.Count == 0)
                        {
                            if (Format == VectorFileWriter.OUTPUT_FORMAT.DXF ||
                                Format == VectorFileWriter.OUTPUT_FORMAT.MAPINFO)
                            {
                                feat.SetField("Layer", " ");
                            }
                        }

                        /* Create the new geometry 
                        * Using getGeometry method one time
                        */
                        feat.SetFID(geo.FID);
                        // A new DotSpatial factory is made for each feature; getGeometry uses it
                        // only to build the intermediate geometries.
                        GeometryFactory gm = new DotSpatial.Topology.GeometryFactory();
                        OSGeo.OGR.Geometry ogrGeo = getGeometry(geo, gm, prjConv);
                        // A null geometry, from a DXF multipoint with several coordinates or an
                        // unhandled geometry class, skips the feature: it is not created and the
                        // progress counter does not advance.
                        if (ogrGeo == null) continue;
                        feat.SetGeometry( ogrGeo );
                        layer.CreateFeature(feat);
                        xCont++;
                    }
                    finally
                    {
                        if (feat != null) feat.Dispose();
                    }
                }
            }
            catch (Exception exc)
            {
                // Errors go to the console and to the log and are not rethrown, so write goes on
                // to its next layer.
                System.Console.WriteLine(exc.Message);
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error listing vector attributes in writing file file " + exc.Message);
            }
        }

		/// <summary>
		/// Fill the points, lines, polygons lists using the current features.
		/// with the generic _features.
		/// </summary>
		private void fillGeometryList()
		{
			// New lists on each call, so a second write does not add the same features again.
			_points = new List<Feature>();
			_lines = new List<Feature>();
			_polygons = new List<Feature>();

			if (_features.Count > 0)
			{
				for (int i = 0; i < _features.Count; i++)
				{
					Mivolor.Controls.Geometries.IGeometry aux = _features[i].Geometry;
					// Checked in order: points, then line-like classes, then polygons. A feature
					// of any other geometry class lands in no list and is left out of the point,
					// line and polygon layers, though the DXF and MapInfo path still passes it on
					// from _features.
					if (aux is Mivolor.Controls.Geometries.Point || aux is Mivolor.Controls.Geometries.MultiPoint)
					{
						_points.Add(_features[i]);
					}
					else if (aux is Mivolor.Controls.Geometries.LineString || aux is Mivolor.Controls.Geometries.LinearRing ||
							 aux is Mivolor.Controls.Geometries.MultiLineString || aux is Mivolor.Controls.Geometries.Curve ||
							 aux is Mivolor.Controls.Geometries.MultiCurve)
					{
						_lines.Add(_features[i]);
					}
					else if (aux is Mivolor.Controls.Geometries.Polygon || aux is Mivolor.Controls.Geometries.MultiPolygon)
					{
						_polygons.Add(_features[i]);
					}
				}
			}
		}

		/// <summary>
		/// Converts the geometry to an OGR geometry, reprojected when a converter is given.
		/// </summary>
		/// <param name="geo">Input geometry from Spherical to write the new</param>
		/// <param name="factory">Geometry Factory from DotSpatial.Topology</param>
		/// <param name="prjConv"></param>
		/// <returns></returns>
        public OSGeo.OGR.Geometry getGeometry(Mivolor.Controls.Geometries.IGeometry geo, GeometryFactory factory, ProjectionConverter prjConv)
        {
            // Each branch builds a DotSpatial geometry and writes it as WKT, which OGR then
            // parses; geoString stays empty when no branch applies.
            WktWriter wkt = new WktWriter();
            string geoString = "";

            // Point and MultiPoint share one path because getGeometryCoors flattens both into a
            // coordinate list.
            if (geo is Mivolor.Controls.Geometries.Point || geo is Mivolor.Controls.Geometries.MultiPoint)
            {
                List<Coordinate> coors = getGeometryCoors(geo);
                //Workaround for MultiPoints due to "bug" in DXF data format
                if (Format == VectorFileWriter.OUTPUT_FORMAT.DXF)
                {
                    // DXF gets a single POINT from the first coordinate. More than one coordinate
                    // logs an error and leaves the geometry empty, so writeVectorGeomAndAtts skips
                    // the feature.
                    if (coors.Count > 1)
                    {
                        ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Geometry type multipolygon not supported for dxf format ");
                    }
                    else
                    {
                        geoString = wkt.Write((DotSpatial.Topology.Geometry)factory.CreatePoint((Coordinate)coors[0]));
                    }
                }
                else
                {
                    //nonDXF works with multipoints
                    geoString = wkt.Write((DotSpatial.Topology.Geometry)factory.CreateMultiPoint(coors));
                }
            }
            else if (geo is Mivolor.Controls.Geometries.LineString || geo is Mivolor.Controls.Geometries.LinearRing || geo is Mivolor.Controls.Geometries.Curve)
            {
                // LineString, LinearRing and Curve are all written as a plain LINESTRING.
                List<Coordinate> coors = getGeometryCoors(geo);
                geoString = wkt.Write((DotSpatial.Topology.Geometry)factory.CreateLineString(coors));
            }
            else if (geo is Mivolor.Controls.Geometries.MultiLineString || geo is Mivolor.Controls.Geometries.MultiCurve)
            {
                // The input is treated as a GeometryCollection; each member is flattened with
                // getGeometryCoors into its own line string, keeping member order.
                List<Mivolor.Controls.Geometries.IGeometry> lines = ((Mivolor.Controls.Geometries.GeometryCollection)geo).Collection;
                List<DotSpatial.Topology.LineString> multiLines = new List<DotSpatial.Topology.LineString>();

                //Generate single line strings and then generate a whole multistring.
                for (int i = 0; i < lines.Count; i++)
                {
                    List<Coordinate> coors = getGeometryCoors(lines[i]);
                    multiLines.Add((DotSpatial.Topology.LineString)factory.CreateLineString(coors));
                }
                geoString = wkt.Write((DotSpatial.Topology.Geometry)factory.CreateMultiLineString(multiLines.ToArray<DotSpatial.Topology.LineString>()));
            }
            else if (geo is Mivolor.Controls.Geometries.Polygon)
            {
                // The exterior and interior rings become DotSpatial linear rings; the two-argument
                // Polygon constructor is used only when holes exist.
                Mivolor.Controls.Geometries.LinearRing exterior = ((Mivolor.Controls.Geometries.Polygon)geo).ExteriorRing;
                Coordinate[] eCoors = VectorFileReader.getCoordinates(exterior.Vertices);
                //interior rings polygons
                List<ILinearRing> intErings = new List<ILinearRing>();
                int numInters = ((Mivolor.Controls.Geometries.Polygon)geo).NumInteriorRing;
                for (int i = 0; i < numInters; i++)
                {
                    Mivolor.Controls.Geometries.LinearRing inter = ((Mivolor.Controls.Geometries.Polygon)geo).InteriorRing(i);
                    Coordinate[] interCoors = VectorFileReader.getCoordinates(inter.Vertices);
                    intErings.Add(factory.CreateLinearRing(interCoors));
                }

                DotSpatial.Topology.Polygon poly;
                if (intErings.Count > 0)
                {
                    poly = new DotSpatial.Topology.Polygon(factory.CreateLinearRing(eCoors), intErings.ToArray<ILinearRing>());
                }
                else
                {
                    poly = new DotSpatial.Topology.Polygon(factory.CreateLinearRing(eCoors));
                }
                geoString = wkt.Write(poly);
            }
            else if (geo is Mivolor.Controls.Geometries.MultiPolygon)
            {
                // Each member of the MultiPolygon is cast to Polygon and built the same way as in
                // the single-polygon branch.
                List<Mivolor.Controls.Geometries.IGeometry> polys = ((Mivolor.Controls.Geometries.GeometryCollection)geo).Collection;
                List<DotSpatial.Topology.Polygon> multiPolygons = new List<DotSpatial.Topology.Polygon>();

                //Generate single polygon and then generate a whole multipolygon.
                for (int i = 0; i < polys.Count; i++)
                {
                    Mivolor.Controls.Geometries.LinearRing exterior = ((Mivolor.Controls.Geometries.Polygon)polys[i]).ExteriorRing;
                    Coordinate[] eCoors = VectorFileReader.getCoordinates(exterior.Vertices);
                    //interior rings polygons
                    List<ILinearRing> intErings = new List<ILinearRing>();
                    int numInters = ((Mivolor.Controls.Geometries.Polygon)polys[i]).NumInteriorRing;
                    for (int j = 0; j < numInters; j++)
                    {
                        Mivolor.Controls.Geometries.LinearRing inter = ((Mivolor.Controls.Geometries.Polygon)polys[i]).InteriorRing(j);
                        Coordinate[] interCoors = VectorFileReader.getCoordinates(inter.Vertices);
                        intErings.Add(factory.CreateLinearRing(interCoors));
                    }

                    DotSpatial.Topology.Polygon poly;
                    if (intErings.Count > 0)
                    {
                        poly = new DotSpatial.Topology.Polygon(factory.CreateLinearRing(eCoors), intErings.ToArray<ILinearRing>());
                    }
                    else
                    {
                        poly = new DotSpatial.Topology.Polygon(factory.CreateLinearRing(eCoors));
                    }
                    multiPolygons.Add(poly);
                }
                geoString = wkt.Write((DotSpatial.Topology.Geometry)factory.CreateMultiPolygon(multiPolygons.ToArray<DotSpatial.Topology.Polygon>()));
            }

            // The geometry is built from WKT in source coordinates. Reprojection is applied
            // afterwards, and only when a converter is given. A geometry that no branch wrote
            // gives no OGR geometry.
            if (geoString == "")
                return null;
            OSGeo.OGR.Geometry res = OSGeo.OGR.Geometry.CreateFromWkt(geoString);
            if (prjConv != null)
            {
                // Transform changes the OGR geometry in place through the converter's coordinate
                // transformation; with a null converter, as in writeBytes, coordinates stay as
                // given.
                res.Transform(prjConv.cTransform);
            }
            return res;
        }

		//return a list of dotspatial.topology coordinates from a igeometry//
		private List<Coordinate> getGeometryCoors(Mivolor.Controls.Geometries.IGeometry geo)
		{
			// Only X and Y are copied, so the output geometries are 2D; point order follows
			// AsPoints.
			List<XY> xys = geo.AsPoints();
			List<Coordinate> coors = new List<Coordinate>();
			for (int i = 0; i < xys.Count; i++)
			{
				coors.Add(new Coordinate(xys[i].X, xys[i].Y));
			}
			return coors;
		}

		//Warning: this operation is not rollbackable
		private void deleteFiles(string filename)
		{
			// Example: "C:\out\roads.shp" gives the base name roads and the folder C:\out.
			string shortname = Path.GetFileNameWithoutExtension(filename);
			string path = Path.GetDirectoryName(filename);

			// Only the top folder is searched. Of the files with the base name, only the file itself,
			// its .prj and the companion files that its format writes are removed.
			List<string> companions = new List<string> { Path.GetExtension(filename).ToLower(), ".prj" };
			// Reads _format, so write sets Format before calling this. For SHP and roads.shp,
			// roads.dbf and roads.shp.xml match, while roads.txt does not and roads_old.dbf is not
			// found by the pattern.
			if (_format == OUTPUT_FORMAT.SHP) companions.AddRange(new[] { ".shp", ".dbf", ".shx", ".shp.xml", ".sbn", ".sbx", ".fbn", ".fbx" });
			else if (_format == OUTPUT_FORMAT.MAPINFO) companions.AddRange(new[] { ".mid", ".mif" });
			else if (_format == OUTPUT_FORMAT.GML) companions.AddRange(new[] { ".xsd", ".gml" });
			// The pattern requires the base name followed by a dot, so the renamed per-geometry
			// files such as roads_lines.shp are not found.
			string[] files = Directory.GetFiles(path, shortname + ".*", System.IO.SearchOption.TopDirectoryOnly);
			foreach (string s in files)
			{
                // The part after the base name is lowercased and compared with the list; for
                // roads.shp.xml it is ".shp.xml".
                if (!companions.Contains(Path.GetFileName(s).Substring(shortname.Length).ToLower()))
                    continue;
                // Each file is deleted on its own, and a failure such as a locked file is ignored
                // so the remaining files are still tried.
                try
                {
				    FileInfo fi = new FileInfo(s);
				    fi.Delete();
                }
                catch
                {
                }
			}
        }
        #endregion

        #region events triggers

        // On generation of a new chunk(
        private void OnWriting(WriteEventArgs writeEventArg)
        {
            // Raised only when at least one handler is attached; handlers run synchronously on the
            // writing thread.
            if(Writing != null)
            {
                Writing(writeEventArg);
            }
        }
        #endregion
    }
}

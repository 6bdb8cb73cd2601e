/*
 * Converts a list of features with attribute parameters into OGR vector data, either as a file on
 * disk in one of five formats or as GML bytes read back from a temporary file. Callers set
 * Features, and the projection through the constructor, before calling write or writeBytes. Both
 * methods run fillGeometryList to split the features into point, line and polygon lists, then
 * create one OGR layer per non-empty list, or one collection layer for DXF and MapInfo. Each layer
 * and its features go to writeVectorGeomAndAtts, which builds fields from the parameters and
 * converts every geometry through getGeometry via WKT. The Format field is shared state: the
 * public methods set it, and the helpers read it to truncate names, apply DXF field rules and
 * choose the point shape.
 */
using System;
using System.Data;
using OSGeo.OGR;
using OSGeo.OSR;
using System.Collections.Generic;
using System.Linq;
using Mivolor.Controls.Projections;
using Mivolor.Controls.Geometries;
using DotSpatial.Topology;
using DotSpatial.Topology.Utilities;
using System.IO;
using System.Reflection;

namespace Mivolor.Controls.Vector
{
	/// <summary>
	/// Keeps projection, format and features between calls; each write or writeBytes call
	/// overwrites Format and rebuilds the three geometry lists.
	/// </summary>
	public class VectorFileWriter
	{
		#region Variables
		/// <summary>
		/// Its Proj4 string tags the layers made by write, and it is the target of the converter
		/// from spherical mercator.
		/// </summary>
		private ProjectionOsr _projection;
		/// <summary>
		/// Set only through the Features setter and read by fillGeometryList, so it must be
		/// assigned before write or writeBytes.
		/// </summary>
		private List<Feature> _features;
		/// <summary>
		/// Until a write method sets it, this holds the enum's zero value, which is SHP.
		/// </summary>
		private OUTPUT_FORMAT _format;
		/// <summary>
		/// Filled by fillGeometryList from _features; the three lists are replaced with new ones on
		/// every call.
		/// </summary>
		private List<Feature> _points = new List<Feature>();
		private List<Feature> _lines = new List<Feature>();
		private List<Feature> _polygons = new List<Feature>(); 
		#endregion

		#region Types
		/// <summary>
		/// The lowercased member names become layer names, so POINT gives the layer "point".
		/// </summary>
		public enum GEOMETRY_TYPE
		{
			POINT,
			LINE,
			POLYGON,
			NONE = -1
		}

		/// <summary>
		/// NONE, or any value not listed, makes getDriver fall back to the GML driver.
		/// </summary>
		public enum OUTPUT_FORMAT
		{
			SHP,
			KML,
			GML,
			DXF,
			MAPINFO,
			NONE = -1
		}
		#endregion

		public VectorFileWriter(ProjectionOsr projection)
		{
			_projection = projection;
		}

		#region Properties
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
		/// Write-only; the list is held by reference, not copied here.
		/// </summary>
		public List<Feature> Features
		{
			set { _features = value; }
		} 
		#endregion

		#region Private Methods
		/// <summary>
		/// Maps the local geometry kind to an OGR type; NONE and any other value give wkbUnknown.
		/// </summary>
		private OSGeo.OGR.wkbGeometryType getGeometryType(GEOMETRY_TYPE type)
		{
			switch (type)
			{
				case GEOMETRY_TYPE.POINT:
					return wkbGeometryType.wkbPoint;
				case GEOMETRY_TYPE.LINE:
					return wkbGeometryType.wkbLineString; ;
				case GEOMETRY_TYPE.POLYGON:
					return wkbGeometryType.wkbPolygon;
				default:
					return wkbGeometryType.wkbUnknown;
			}
		}

		/// <summary>
		/// Only integer and double parameters get numeric OGR fields; logical, date and unknown
		/// types are all stored as strings.
		/// </summary>
		private OSGeo.OGR.FieldType getFieldType(int type)
		{
			if (type == ParameterType.INTEGERTYPE)
				return FieldType.OFTInteger;
			if (type == ParameterType.DOUBLETYPE)
				return FieldType.OFTReal;
			if (type == ParameterType.STRINGTYPE)
				return FieldType.OFTString;
			if (type == ParameterType.LOGICALTYPE)
				return FieldType.OFTString;
			if (type == ParameterType.DATETYPE)
				return FieldType.OFTString;

			return FieldType.OFTString;
		}

		/// <summary>
		/// Builds the output data format driver based on the specified output format.
		/// </summary>
		/// <param name="format">OUTPUT_FORMAT the output file format.</param>
		/// <returns>An OSGeo.OGR.Driver object for the specified output file format.</returns>
		private OSGeo.OGR.Driver getDriver(OUTPUT_FORMAT format)
		{
			// GetDriverByName gives null when the named driver is not registered, so
			// Ogr.RegisterAll must run first and write checks the result.
			OSGeo.OGR.Driver driver;
			switch (format)
			{
				case OUTPUT_FORMAT.SHP:
					driver = OSGeo.OGR.Ogr.GetDriverByName("ESRI Shapefile");
					break;
				case OUTPUT_FORMAT.KML:
					driver = OSGeo.OGR.Ogr.GetDriverByName("KML");
					break;
				case OUTPUT_FORMAT.GML:
					driver = OSGeo.OGR.Ogr.GetDriverByName("GML");
					break;
				case OUTPUT_FORMAT.DXF:
					driver = OSGeo.OGR.Ogr.GetDriverByName("DXF");
					break;
				case OUTPUT_FORMAT.MAPINFO:
					driver = OSGeo.OGR.Ogr.GetDriverByName("MapInfo File");
					break;
				// Reached for NONE, so an unset or unknown format still yields a driver.
				default:
					driver = OSGeo.OGR.Ogr.GetDriverByName("GML");
					break;
			}

			return driver;
		}
		#endregion
		/// <summary>
		/// Method to return memory byte array that contains the polygons and atributes.
		/// </summary>
		/// <returns>Bytes array.</returns>
		public byte[] writeBytes()
		{
			// Every call uses the same fixed file name in the temp folder; the file is deleted
			// once its bytes are read.
			String filename = Path.GetTempPath() + "BDKOutTemp.gml";
			
			// GML here means writeVectorGeomAndAtts applies neither the SHP name truncation nor
			// the DXF field rules; Format keeps this value after the call returns.
			Format = OUTPUT_FORMAT.GML;
			try
			{
				MemoryStream memStream = new MemoryStream();

				// Drivers must be registered before GetDriverByName can find them.
				OSGeo.OGR.Ogr.RegisterAll();

				// try to load the memory vector driver
				OSGeo.OGR.Driver driver = OSGeo.OGR.Ogr.GetDriverByName("GML");
				if (driver == null)
				{
					ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error loading memory vector driver");
					return null;
				}                

				// Create memory data source
				OSGeo.OGR.DataSource memoryDS;
				
				// Asks the GML driver not to write an XML schema alongside the data.
				string[] driverOptions = new string[] { "XSISCHEMA=OFF"};
				memoryDS = driver.CreateDataSource(filename, driverOptions);

				if (memoryDS == null)
				{
					ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error Unable generate memory vector data set ");
					return null;
				}

				// Define spatial reference
				OSGeo.OSR.SpatialReference srs = new OSGeo.OSR.SpatialReference("");
				srs.ImportFromEPSG(3785); //ESPG code for Projection Mercator WGS84

				// Must run before the count checks below, since it builds the lists they test.
				fillGeometryList();

				if (_points.Count > 0)
				{
					// Create points vector layer
					string pointsLyrName = Enum.GetName(typeof(GEOMETRY_TYPE), GEOMETRY_TYPE.POINT).ToLower();
					// The layer is declared multipoint because getGeometry turns every non-DXF
					// point into a MULTIPOINT.
					OSGeo.OGR.Layer memoryLayer = memoryDS.CreateLayer(pointsLyrName, srs, wkbGeometryType.wkbMultiPoint, null);					
					
					if (memoryLayer == null)
					{
						ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error generating memory vector layer");
						// Any failing layer makes the whole call return null, the same result as
						// an exception.
						return null;
					}

					//Write geometry and attributes to points vector layer
					writeVectorGeomAndAtts(memoryLayer, _points, null);					

					memoryLayer.Dispose();
				}

				if (_lines.Count > 0)
				{
					// Create lines vector layer
					string polLyrName = Enum.GetName(typeof(GEOMETRY_TYPE), GEOMETRY_TYPE.LINE).ToLower();
					OSGeo.OGR.Layer memoryLayer = memoryDS.CreateLayer(polLyrName, srs, wkbGeometryType.wkbMultiLineString, null);

					if (memoryLayer == null)
					{
						ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error generating memory vector layer");
						return null;
					}

					//Write geometry and attributes to lines vector layer
					writeVectorGeomAndAtts(memoryLayer, _lines, null);

					memoryLayer.Dispose();
				}

				if (_polygons.Count > 0)
				{
					// Create polygons vector layer
					string polLyrName = Enum.GetName(typeof(GEOMETRY_TYPE), GEOMETRY_TYPE.POLYGON).ToLower();
					OSGeo.OGR.Layer memoryLayer = memoryDS.CreateLayer(polLyrName, srs, wkbGeometryType.wkbMultiPolygon, null);

					if (memoryLayer == null)
					{
						ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error generating memory vector layer");
						return null;
					}

					//Write geometry and attributes to area vector layer
					writeVectorGeomAndAtts(memoryLayer, _polygons, null);

					memoryLayer.Dispose();
				}

				// Dispose resources
				memoryDS.Dispose();

				// The data source is disposed first so the driver finishes writing the file before
				// its bytes are read here.
				Stream ms = File.OpenRead(filename);
				byte[] dataBytes = new byte[ms.Length];
				ms.Read(dataBytes, 0, dataBytes.Length);
				ms.Close();

				FileInfo f = new FileInfo(filename);
				// The temp file is removed only on the success path; an exception skips this step.
				f.Delete();

				return dataBytes;
			}
			catch (Exception ex)
			{
				ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error writing vector in memory: " + ex.Message);
				return null;
			}			
		}
		/// <summary>
		/// Write an ogr vector file in the especified format (using Ogr lib).
		/// </summary>
		/// <param name="_filename">The resulting vector file path.</param>
		/// <param name="format">OUTPUT_FORMAT vector file format.</param>
		public void write(string _filename, OUTPUT_FORMAT format)
		{
			// Used only for the final completion event, which fires from the finally block even
			// after an early return or exception.
			int total = 100;
			try
			{
				OSGeo.OGR.Ogr.RegisterAll();

				// Load the driver selected format
				OSGeo.OGR.Driver driver = getDriver(format);
				// Set before the helpers run, since they read Format rather than the parameter.
				Format = format;

				if (driver == null)
				{
					ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error loading vector driver" + _filename + ", " + format);
					return;
				}

				// Create dataSource
				OSGeo.OGR.DataSource dataSource;
				OSGeo.OGR.DataSource tempDataSource = null;
				try
				{
					// Opened read-only only to see whether a data source already exists at the
					// path; if one does, the driver deletes it. Any failure here is ignored.
					tempDataSource = Ogr.Open(_filename, 0);
					if (tempDataSource != null)
						driver.DeleteDataSource(_filename);
				}
				catch
				{

				}
				finally
				{
					if (tempDataSource != null)
						tempDataSource.Dispose();

					// Runs whether or not the open succeeded, to clear leftover sidecar files for
					// the chosen format.
					deleteFiles(_filename, format);
				}

				string[] option = null;
				string path, codeBase;
				Uri uri;
				// The working directory is switched to the assembly's folder so the relative
				// HEADER and TRAILER paths resolve there. The change applies to the whole process
				// and is not undone.
				if (format == OUTPUT_FORMAT.DXF || format == OUTPUT_FORMAT.MAPINFO)
				{

					// CodeBase is a file URI; taking its directory and then Uri.LocalPath turns it
					// back into a local folder path.
					codeBase = Assembly.GetExecutingAssembly().GetName().CodeBase;
					path = Path.GetDirectoryName(codeBase);
					uri = new Uri(path);
					System.Environment.CurrentDirectory = uri.LocalPath;
					option = new string[] {"HEADER=./header.dxf", "TRAILER=./trailer.dxf"};
				}
				dataSource = driver.CreateDataSource(_filename, option);
				            
				if (dataSource == null)
				{
					ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error Unable generate vector data set " + _filename);
					return;
				}                

				// Define spatial reference
				OSGeo.OSR.SpatialReference srs = new OSGeo.OSR.SpatialReference("");
				// Output layers are tagged with the target projection, matching the coordinates
				// after the converter below transforms them.
				srs.ImportFromProj4(_projection.Proj4);

				// Stored coordinates are treated as spherical mercator and transformed into
				// _projection for each geometry.
				ProjectionConverter prjConv = new ProjectionConverter(ProjectionOsr.SphericalMercator, _projection);

				fillGeometryList();

				// DXF and MapInfo receive every feature in one geometry-collection layer built
				// from _features, not from the split lists.
				if (format == OUTPUT_FORMAT.DXF || format == OUTPUT_FORMAT.MAPINFO)
				{
					// Create vector layer which name is mainLayer
					string polLyrName = "mainLayer";
					//DONT REMOVE THIS. BECAUSE THE LINES ARE NOT DRAWING WHEN THE LAYER NAME IS "POLYGONS". 
					//DXFdriverDXF write function is drawing lines like 3DLines, if the columns name has some especial character as "/,\" or " "
					OSGeo.OGR.Layer dxfmapLayer = dataSource.CreateLayer(polLyrName, srs, wkbGeometryType.wkbGeometryCollection, null);
                   
					if (dxfmapLayer == null)
					{
						ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error generating vector layer " + _filename);
						return;
					}

					//Write geometry and attributes to vector layer
					writeVectorGeomAndAtts(dxfmapLayer, _features, prjConv);
					dxfmapLayer.Dispose();
				}
				else
				{
					// Each non-empty list gets its own layer, so an input with points and polygons
					// only yields the layers "point" and "polygon".
					if (_points.Count > 0)
					{
						// Create points vector layer
						string pointsLyrName = Enum.GetName(typeof(GEOMETRY_TYPE), GEOMETRY_TYPE.POINT).ToLower();
						OSGeo.OGR.Layer dataLayer = dataSource.CreateLayer(pointsLyrName, srs, wkbGeometryType.wkbMultiPoint, null);

						if (dataLayer == null)
						{
							ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error generating vector layer " + _filename);
							return;
						}

						//Write geometry and attributes to points vector layer
						writeVectorGeomAndAtts(dataLayer, _points, prjConv);

						dataLayer.Dispose();
					}

					if (_lines.Count > 0)
					{
						// Create lines vector layer
						string polLyrName = Enum.GetName(typeof(GEOMETRY_TYPE), GEOMETRY_TYPE.LINE).ToLower();
						OSGeo.OGR.Layer dataLayer = dataSource.CreateLayer(polLyrName, srs, wkbGeometryType.wkbMultiLineString, null);

						if (dataLayer == null)
						{
							ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error generating vector layer " + _filename);
							return;
						}

						//Write geometry and attributes to lines vector layer
						writeVectorGeomAndAtts(dataLayer, _lines, prjConv);

						dataLayer.Dispose();
					}

					if (_polygons.Count > 0)
					{
						// Create polygons vector layer
						string polLyrName = Enum.GetName(typeof(GEOMETRY_TYPE), GEOMETRY_TYPE.POLYGON).ToLower();
						OSGeo.OGR.Layer dataLayer = dataSource.CreateLayer(polLyrName, srs, wkbGeometryType.wkbMultiPolygon, null);

						if (dataLayer == null)
						{
							ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error generating vector layer " + _filename);
							return;
						}

						//Write geometry and attributes to area vector layer
						writeVectorGeomAndAtts(dataLayer, _polygons, prjConv);
						
						dataLayer.Dispose();
					}
				}

				//Process shp data base
				if (format == OUTPUT_FORMAT.SHP && dataSource.GetLayerCount() > 1)
				{
					for (int i = 2; i > -1; i--)
					{
						OSGeo.OGR.Layer outLayer = dataSource.GetLayerByIndex(i);

						// Null is skipped for indices past the last layer; passing 1 to
						// GetFeatureCount asks the driver to count even when that is costly.
						if (outLayer != null && outLayer.GetFeatureCount(1) > 0)
						{
							string layerType = "";
							// The suffix is chosen from the layer's geometry type; any type that
							// is not line or polygon is treated as points.
							if (outLayer.GetGeomType() == wkbGeometryType.wkbLineString
								|| outLayer.GetGeomType() == wkbGeometryType.wkbMultiLineString)
							{
								layerType = "lines";
							}
							else if (outLayer.GetGeomType() == wkbGeometryType.wkbPolygon
									|| outLayer.GetGeomType() == wkbGeometryType.wkbMultiPolygon)
							{
								layerType = "polygons";
							}
							else
							{
								layerType = "points";
							}

							// Create annotation Vector file
							string anshpFilename = _filename.Replace(".shp", "_" + layerType + ".shp");
							DataSource annDS = driver.CreateDataSource(anshpFilename, null);
							OSGeo.OGR.Layer annLayer = annDS.CopyLayer(outLayer, layerType + "_annotation", null);

							annLayer.Dispose();
							annDS.Dispose();

							outLayer.Dispose();

							// Remove the layers with annotations and colors
							dataSource.DeleteLayer(i);
							
						}
						else if (outLayer != null)
						{
							outLayer.Dispose();
						}
					}
				}
				
				// Disposing the data source makes the driver finish writing and close the files.
				dataSource.Dispose();
			}
			catch (Exception ex)
			{
			  // Errors are only logged; the caller gets no exception and no return value to detect
			  // failure.
			  ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error writing vector file " + _filename + ": " + ex.Message );
			}
			finally
			{
				OnWriting(new WriteEventArgs(total, total, "TaskCompleted"));
			}
		}

		/// <summary>
		/// Writes individual geometry and attributes to the specified layer.
		/// </summary>
		/// <param name="layer">OSGeo.OGR.Layer the object where the feature will be written.</param>
		/// <param name="features">List<Feature> the DEFG object that carry the geometry and attributes to write.</param>
		/// <param name="prjConv">Transform object that carry the data to transform the geometries. </param>
		private void writeVectorGeomAndAtts(OSGeo.OGR.Layer layer, List<Feature> features, ProjectionConverter prjConv)
		{
			// This value is replaced below once the counts are known; it stays 100 only if an
			// exception comes first.
			int total = 100;
			try
			{
				// Only features with at least one parameter contribute columns.
				List<Feature> vfeatures = features.FindAll(feat => feat.Attributes.Parameters.Count > 0);
				List<string> cols = new List<string>();
				List<int> colsType = new List<int>();
				// For example 30 such features out of 50 gives 30 + 0 + 50 + 100 = 180 and a step
				// of 9, so progress is sent at 0, 9, 18 and so on. Total is at least 100, so step
				// is never zero.
				total = vfeatures.Count + cols.Count + features.Count + 100;
				int step = total / 20; //for show progress each 5%
				int progress = 0;
				OnWriting(new WriteEventArgs(0, total, "ExportRaster_Title"));
				//Prepare all the columns for this layer
				for (int i = 0; i < vfeatures.Count; i++)
				{
					if (progress % step == 0)
						OnWriting(new WriteEventArgs(progress, total, null));
					var vecParams = vfeatures[i].Attributes.Parameters.ToList();
					foreach (Parameter param in vecParams)
					{
						// Column names are collected in first-seen order, and each name takes its
						// type from the first feature that has it.
						if (cols.IndexOf(param.NAME) == -1)
						{
							cols.Add(param.NAME);
							colsType.Add(param.TYPE);
						}
					}
					progress++;
				}
				List<FieldDefn> arrColumns = new List<FieldDefn>();

				for (int i = 0; i < cols.Count; i++)
				{
					if (progress % step == 0)
						OnWriting(new WriteEventArgs(progress, total, null));

					// Shapefile field names are limited to 10 characters, so "population_total"
					// becomes "population". Two names that share their first ten characters map to
					// one field.
					if (Format == OUTPUT_FORMAT.SHP)
					{
						if (cols[i].Length > 10)
							cols[i] = cols[i].Substring(0, 10);
					}

					// DXF keeps a single "Layer" column: ANNOTATION, NAME and VALUE are renamed to
					// it, LAYER passes as is, and any other column is skipped without advancing
					// progress.
					if (Format == OUTPUT_FORMAT.DXF)
					{
						if (cols[i].ToUpper() == "ANNOTATION" || cols[i].ToUpper() == "NAME" || cols[i].ToUpper() == "VALUE")
							cols[i] = "Layer";
						else if (cols[i].ToUpper() != "LAYER")
							continue;
					}

					FieldDefn oField = new FieldDefn(cols[i], getFieldType(colsType[i]));
					if (arrColumns.IndexOf(oField) == -1)
					{
						arrColumns.Add(oField);
						// The second argument asks OGR to adjust the field definition if the
						// driver cannot store it exactly.
						layer.CreateField(oField, 1 /*gdal constant*/);
					}
					progress++;
				}



				//try to add just the layer column
				if (vfeatures.Count == 0)
				{
					// Even with no parameters anywhere, DXF and MapInfo get a LAYER field so that
					// the blank value set for each feature has a target.
					if (Format == OUTPUT_FORMAT.DXF || Format == OUTPUT_FORMAT.MAPINFO)
					{
						FieldDefn oField = new FieldDefn("LAYER", FieldType.OFTString);
						if (arrColumns.IndexOf(oField) == -1)
						{
							arrColumns.Add(oField);
							layer.CreateField(oField, 1 /*gdal constant*/);
						}
					}
				}
				for (int i = 0; i < features.Count; i++)
				{
					if (progress % step == 0)
						OnWriting(new WriteEventArgs(progress, total, null));

					Geometries.Geometry geo = features[i].Geometry;
					var vecParams = features[i].Attributes.Parameters.ToList();

					// Each OGR feature follows the layer's current definition, so all fields must
					// be created before this loop.
					OSGeo.OGR.Feature feature = new OSGeo.OGR.Feature(layer.GetLayerDefn());
					try
					{
						foreach (Parameter param in vecParams)
						{
							// Any of the four names sets "Layer", so when a feature has several of
							// them the last one wins.
							if (Format == OUTPUT_FORMAT.DXF)
							{
								string paramnameuc = param.NAME.ToUpper();
								if (paramnameuc == "LAYER" || paramnameuc == "ANNOTATION" || paramnameuc == "NAME" || paramnameuc == "VALUE")
									feature.SetField("Layer", param.VALUE);
							}
							else
							{
								// The same ten-character cut as above, so the name matches the
								// field that was created.
								string fieldName = (Format == OUTPUT_FORMAT.SHP && param.NAME.Length > 10) ? param.NAME.Substring(0, 10) : param.NAME;
								// Parsing uses the current culture. A malformed value throws, and
								// the outer catch then stops the rest of this layer's features.
								if (param.TYPE == ParameterType.DOUBLETYPE)
									feature.SetField(fieldName, Double.Parse(param.VALUE));
								else if (param.TYPE == ParameterType.INTEGERTYPE)
									feature.SetField(fieldName, Int32.Parse(param.VALUE));
								else
									feature.SetField(fieldName, param.VALUE);
							}
						}

						//try to add just the layer column
						if (vecParams.Count == 0)
						{
							if (Format == OUTPUT_FORMAT.DXF || Format == OUTPUT_FORMAT.MAPINFO)
							{
								feature.SetField("Layer", " ");
							}
						}

						// The OGR feature ID is taken from the stored geometry's FID.
						feature.SetFID(geo.FID);

						// A null result, for example a DXF multipoint, skips CreateFeature, but
						// progress still advances.
						OSGeo.OGR.Geometry ogrGeometry = getGeometry(geo, prjConv);

						if (ogrGeometry != null)
						{
							feature.SetGeometry(ogrGeometry);
							layer.CreateFeature(feature);
						}

						progress++;
					}
					finally
					{
						// The native feature is released after each iteration, whether or not it
						// was written.
						if (feature != null)
							feature.Dispose();
					}
				}
			}
			catch (Exception ex)
			{
				// Errors go both to the console and to the control logger, then the method returns
				// without rethrowing.
				Console.WriteLine(ex.Message);
				ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error listing vector attributes in writing file file " + ex.Message);

			}
		}

		/// <summary>
		/// Fills the geometry lists depending on the geometry type of each individual geometry in the features list.
		/// </summary>
		private void fillGeometryList()
		{
			// Fresh lists mean a second call never mixes in features from an earlier call.
			_points = new List<Feature>();
			_lines = new List<Feature>();
			_polygons = new List<Feature>();

			// A feature whose geometry matches none of the three checks is left out of all three
			// lists.
			if (_features.Count > 0)
			{
				for (int i = 0; i < _features.Count; i++)
				{
					Geometries.Geometry geo = _features[i].Geometry;
					// Collections are sorted by their generic element type, so a point collection
					// goes to the points list.
					if (geo is Geometries.Point || geo is Geometries.AbstractGeometryCollection<Geometries.Point>)
					{
						_points.Add(_features[i]);
					}
					else if (geo is Geometries.LineString || geo is Geometries.LinearRing
									|| geo is Geometries.AbstractGeometryCollection<Geometries.LineString>)
					{
						_lines.Add(_features[i]);
					}
					else if (geo is Geometries.Polygon || geo is Geometries.AbstractGeometryCollection<Geometries.Polygon>)
					{
						_polygons.Add(_features[i]);
					}
				}
			}
		}

		/// <summary>
		/// Builds WKT with DotSpatial, then has OGR parse it; an empty WKT string means no
		/// geometry.
		/// </summary>
		public OSGeo.OGR.Geometry getGeometry(Mivolor.Controls.Geometries.Geometry geo, ProjectionConverter prjConv)
		{

			WktWriter wk = new WktWriter();
			string wkt = "";
			if (geo is Geometries.Point || geo is Geometries.AbstractGeometryCollection<Geometries.Point>)
			{
				List<DotSpatial.Topology.Coordinate> coors = getGeometryCoors(geo);				
				// DXF takes a single point; for any other format even one point becomes a
				// one-member MULTIPOINT, matching the multipoint layers.
				if (Format == OUTPUT_FORMAT.DXF) //this format has just one coordinate
				{
					if (coors.Count > 1)
					{
						ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Geometry type multipolygon not supported for dxf format ");
					}
					else
						wkt = wk.Write(GeometryFactory.Default.CreatePoint(coors[0]));
				}
				else
				{
					wkt = wk.Write(GeometryFactory.Default.CreateMultiPoint(coors));
				}

			}
			else if (geo is Geometries.LineString || geo is Geometries.LinearRing)
			{
				// Rings and line strings both become one LINESTRING from the flattened
				// coordinates.
				List<DotSpatial.Topology.Coordinate> coors = getGeometryCoors(geo);
				wkt = wk.Write(GeometryFactory.Default.CreateLineString(coors));
			}
			else
			{
				if (geo is Geometries.AbstractGeometryCollection<Geometries.LineString>)
				{
					List<DotSpatial.Topology.LineString> lines = new List<DotSpatial.Topology.LineString>();
					// Each member line is converted on its own so the MULTILINESTRING keeps the
					// lines separate.
					foreach (Geometries.LineString line in (geo as Geometries.AbstractGeometryCollection<Geometries.LineString>).Collection)
					{
						List<DotSpatial.Topology.Coordinate> lcoors = getGeometryCoors(line);
						lines.Add((DotSpatial.Topology.LineString)GeometryFactory.Default.CreateLineString(lcoors));
					}
					wkt = wk.Write((GeometryFactory.Default.CreateMultiLineString(lines.ToArray())));
				}
				else if (geo is Geometries.Polygon)
				{
					Geometries.Polygon polygon = geo as Geometries.Polygon;
					// Set Polygon exterior geometry from data
					DotSpatial.Topology.Coordinate[] extCoors = VectorFileReader.getCoordinates(polygon.ExteriorRing.Vertices);

					//Set Polygon interior rings
					List<DotSpatial.Topology.ILinearRing> innerRings = new List<DotSpatial.Topology.ILinearRing>();
					int innerCount = polygon.NumInteriorRing;
					for (int j = 0; j < innerCount; j++)
					{
						Mivolor.Controls.Geometries.LinearRing ir = polygon.InteriorRing(j);
						DotSpatial.Topology.Coordinate[] intCoors = VectorFileReader.getCoordinates(ir.Vertices);
						innerRings.Add(GeometryFactory.Default.CreateLinearRing(intCoors));
					}

					DotSpatial.Topology.Polygon p;
					// The two constructors differ only in whether holes are passed; a polygon with
					// zero interior rings takes the shell-only form.
					if (innerRings.Count > 0)
						p = new DotSpatial.Topology.Polygon(GeometryFactory.Default.CreateLinearRing(extCoors), innerRings.ToArray());
					else
						p = new DotSpatial.Topology.Polygon(GeometryFactory.Default.CreateLinearRing(extCoors));


					wkt = wk.Write(p);
				}
				else if (geo is Geometries.AbstractGeometryCollection<Geometries.Polygon>)
				{
					List<DotSpatial.Topology.Polygon> polys = new List<DotSpatial.Topology.Polygon>();
					// Every member polygon gets its shell and holes rebuilt the same way as the
					// single-polygon branch above.
					foreach (Geometries.Polygon polygon in (geo as Geometries.AbstractGeometryCollection<Geometries.Polygon>).Collection)
					{
						// Set Polygon exterior geometry from data
						Mivolor.Controls.Geometries.LinearRing exterLinearring = polygon.ExteriorRing;
						DotSpatial.Topology.Coordinate[] extCoors = VectorFileReader.getCoordinates(exterLinearring.Vertices);

						//Set Polygon interior rings
						List<DotSpatial.Topology.ILinearRing> innerRings = new List<DotSpatial.Topology.ILinearRing>();
						int innerCount = polygon.NumInteriorRing;
						for (int j = 0; j < innerCount; j++)
						{
							Mivolor.Controls.Geometries.LinearRing ir = polygon.InteriorRing(j);
							DotSpatial.Topology.Coordinate[] intCoors = VectorFileReader.getCoordinates(ir.Vertices);
							innerRings.Add(GeometryFactory.Default.CreateLinearRing(intCoors));
						}
						DotSpatial.Topology.Polygon p;
						if (innerRings.Count > 0)
							p = new DotSpatial.Topology.Polygon(GeometryFactory.Default.CreateLinearRing(extCoors), innerRings.ToArray());
						else
							p = new DotSpatial.Topology.Polygon(GeometryFactory.Default.CreateLinearRing(extCoors));
						polys.Add(p);
					}

					wkt = wk.Write((GeometryFactory.Default.CreateMultiPolygon(polys.ToArray())));
				}
			}
			// Coordinates are taken as they are stored, and reprojection happens only here.
			// writeBytes passes null, so its output keeps the stored coordinates and is tagged
			// with EPSG 3785.
			// A geometry that no branch wrote, such as a DXF multipoint, gives no OGR geometry.
			if (wkt == "")
				return null;
			OSGeo.OGR.Geometry ogrGeo = OSGeo.OGR.Geometry.CreateFromWkt(wkt);

			if (prjConv != null)
				ogrGeo.Transform(prjConv.cTransform);

			return ogrGeo;
		}
		/// <summary>
		/// Keeps only X and Y from AsPoints, so output coordinates are always two-dimensional.
		/// </summary>
		private List<DotSpatial.Topology.Coordinate> getGeometryCoors(Geometries.Geometry geo)
		{
			List<XY> points = geo.AsPoints();
			List<DotSpatial.Topology.Coordinate> gCoors = new List<DotSpatial.Topology.Coordinate>();
			for (int i = 0; i < points.Count; i++)
			{
				gCoors.Add(new DotSpatial.Topology.Coordinate(points[i].X, points[i].Y));
			}
			return gCoors;
		}

		/// <summary>
		/// Method to delete all files of the vector formats.
		/// </summary>
		/// <param name="filename">The vector file shp|gdb|dxf|mpi</param>
		/// <param name="format">OUTPUT_FORMAT object with the vector type format.</param>
		private void deleteFiles(string filename, OUTPUT_FORMAT format)
		{
			// Sidecar names come from the base name without its extension, joined with the
			// original folder.
			try
			{
				String withoutExt = Path.GetFileNameWithoutExtension(filename);
				String directory = Path.GetDirectoryName(filename);
				FileInfo f;
				switch (format)
				{
					// A shapefile spreads over several files, and each one present is removed so a
					// stale index cannot outlive the new data.
					case OUTPUT_FORMAT.SHP:
						//remove .shp
						f = new FileInfo(Path.Combine(directory, withoutExt + ".shp"));
						if (f.Exists) f.Delete();
						//remove .dbf
						f = new FileInfo(Path.Combine(directory, withoutExt + ".dbf"));
						if (f.Exists) f.Delete();
						//remove .shx
						f = new FileInfo(Path.Combine(directory, withoutExt + ".shx"));
						if (f.Exists) f.Delete();
						//remove .shp.xml
						f = new FileInfo(Path.Combine(directory, withoutExt + ".shp.xml"));
						if (f.Exists) f.Delete();
						//remove .sbn
						f = new FileInfo(Path.Combine(directory, withoutExt + ".sbn"));
						if (f.Exists) f.Delete();
						//remove .sbx
						f = new FileInfo(Path.Combine(directory, withoutExt + ".sbx"));
						if (f.Exists) f.Delete();
						//remove .fbn
						f = new FileInfo(Path.Combine(directory, withoutExt + ".fbn"));
						if (f.Exists) f.Delete();
						//remove .fbx
						f = new FileInfo(Path.Combine(directory, withoutExt + ".fbx"));
						if (f.Exists) f.Delete();
						break;
					case OUTPUT_FORMAT.MAPINFO:
						//remove .mid
						f = new FileInfo(Path.Combine(directory, withoutExt + ".mid"));
						if (f.Exists) f.Delete();
						//remove .mif
						f = new FileInfo(Path.Combine(directory, withoutExt + ".mif"));
						if (f.Exists) f.Delete();
						break;
					case OUTPUT_FORMAT.GML:
						//remove .xsd
						f = new FileInfo(Path.Combine(directory, withoutExt + ".xsd"));
						if (f.Exists) f.Delete();
						//remove .gml
						f = new FileInfo(Path.Combine(directory, withoutExt + ".gml"));
						if (f.Exists) f.Delete();
						break;
				}
				//remove .prj
				f = new FileInfo(Path.Combine(directory, withoutExt + ".prj"));
				if (f.Exists) f.Delete();

				//remove original file				
				f = new FileInfo(filename);
				if (f.Exists) f.Delete();
			}
			catch { }
		}

		/// <summary>
		/// Handlers receive progress as a current value, a total and an optional message key.
		/// </summary>
		public delegate void WriteEventHandler(WriteEventArgs evt);
		public event WriteEventHandler Writing;
		/// <summary>
		/// Does nothing when no handler is attached.
		/// </summary>
		private void OnWriting(WriteEventArgs writeEventArg)
		{
			if (Writing != null)
				Writing(writeEventArg);
		}
	}
}

/*
 * Reads features from a WFS source through GDAL/OGR and checks whether its coordinates suit a
 * given projection. Read opens FilePath with the WFS driver. Layer by layer, it sets Projection
 * from the layer's spatial reference, limits the layer to Bounds, and passes it to ReportLayer
 * with one shared geometry list. checkVectorProjection opens the source under a static lock and
 * takes one coordinate from a sample feature. It maps checkProjection's answer to SUCCESS or
 * OVERFLOW, and logs any failure and reports it as EXCEPTION.
 */
using System;
using System.Collections.Generic;
using OSGeo.OGR;
using OSGeo.OSR;
using Mivolor.Controls.Geometries;

namespace Mivolor.Controls {
	public class WFSGdal : VectorFileReader {
		/// <summary>
		/// Shared by all instances, so concurrent checkVectorProjection calls register drivers and
		/// open sources one at a time.
		/// </summary>
		static object lockObject = new object();
		public WFSGdal(string wfs_url, ProjectionOsr projection) : base(wfs_url, projection) { }
		public WFSGdal(string wfs_url, Bounds bounds, string[] filterOptions) : base(wfs_url, bounds, filterOptions) { }
		
		public override void Read() {
			readWFS();
		}
		public void readWFS() {
			try {
				OSGeo.OGR.Driver drv = OSGeo.OGR.Ogr.GetDriverByName("WFS");
				OSGeo.OGR.DataSource src = drv.Open(FilePath, 0);
				List<Geometries.Geometry> geometries = new List<Geometries.Geometry>();
				for (int i = 0; i < src.GetLayerCount(); i++) {

					OSGeo.OGR.Layer layer = src.GetLayerByIndex(i);
					string prjProj4 = string.Empty;
					// Projection is replaced for each layer, so after the loop it holds the last
					// layer's PROJ.4 definition.
					layer.GetSpatialRef().ExportToProj4(out prjProj4);
					Projection = new ProjectionOsr(ProjectionOsr.DefType.PROJ4, prjProj4);
					
					// The filter rectangle is passed as minX, minY, maxX, maxY taken from Bounds.
					layer.SetSpatialFilterRect(Bounds.Left, Bounds.Bottom, Bounds.Right, Bounds.Top);
					ReportLayer(geometries, layer);
				}
				src.Dispose();
			} catch (Exception exc) {
				ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error reading vector file " + FilePath + ": " + exc.Message);
			}
		}
		public static OPERATION_RESULT checkVectorProjection(string _wfs_url, ProjectionOsr srcPrj) {
			try {
				lock (lockObject) {
					OSGeo.OGR.Ogr.RegisterAll();
					OSGeo.OGR.DataSource ds = OSGeo.OGR.Ogr.Open(_wfs_url, 0);
					if (ds == null) {
						ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error opening vector file " + _wfs_url);
						return OPERATION_RESULT.EXCEPTION;
					}

					OSGeo.OGR.Driver drv = ds.GetDriver();
					if (drv == null) {
						ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error loading vector file driver" + _wfs_url);
						return OPERATION_RESULT.EXCEPTION;
					}

					OSGeo.OGR.Layer layer = ds.GetLayerByIndex(0);
					OSGeo.OGR.Feature feature = null;
					// With the count forced, the feature with id 1 is used when there is more than
					// one, otherwise id 0.
					if (layer.GetFeatureCount(1) > 1) {
						feature = layer.GetFeature(1);
					} else {
						feature = layer.GetFeature(0);
					}
					OSGeo.OGR.Geometry geometry = feature.GetGeometryRef();
					double x = 0;
					double y = 0;
					// Takes the first vertex: directly for points and lines, from the first ring
					// of a polygon, and from the first ring of the first part of a multipolygon.
					if (geometry.GetPointCount() > 0) {
						x = geometry.GetX(0);
						y = geometry.GetY(0);
					} else {
						OSGeo.OGR.Geometry inner = geometry.GetGeometryRef(0);
						if (inner.GetPointCount() > 0) {
							x = inner.GetX(0);
							y = inner.GetY(0);
						} else {
							x = inner.GetGeometryRef(0).GetX(0);
							y = inner.GetGeometryRef(0).GetY(0);
						}
					}
					ds.Dispose();
					DotSpatial.Topology.Coordinate coord = new DotSpatial.Topology.Coordinate(x, y, 0);
					bool projected = checkProjection(coord, srcPrj);
					// A false result from checkProjection is reported as OVERFLOW.
					if (!projected) return OPERATION_RESULT.OVERFLOW;
				}
				return OPERATION_RESULT.SUCCESS;
			} catch (Exception exc) {				
				ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error checking vector file " + _wfs_url + " projection " + srcPrj.Proj4 + ": " + exc.Message);
				return OPERATION_RESULT.EXCEPTION;
			}
		}
	}
}

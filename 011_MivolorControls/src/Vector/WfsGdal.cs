/*
 * Loads features from a WFS endpoint through GDAL/OGR into the VectorFileReader base state. It
 * also offers a static check that samples one coordinate from a source's first layer and tests it
 * against a projection. Read delegates to readWFS, which visits every layer, records its
 * projection, clips it to Bounds and hands it to ReportLayer. checkVectorProjection runs under a
 * shared lock and reports its outcome as an OperationResult rather than throwing.
 */
using DotSpatial.Topology;
using OSGeo.OGR;
using System;
using System.Collections.Generic;

namespace Mivolor.Controls.Vector
{
    public class WFSGdal : VectorFileReader
    {
        /// <summary>
        /// Serialises checkVectorProjection calls across all instances and threads.
        /// </summary>
        private static readonly Object lockObject = new Object();

        public WFSGdal(string wfs_url, ProjectionOsr projection) : base(wfs_url, projection)
        {
        }

        public WFSGdal(string wfs_url, Bounds bounds, string[] filterOptions) : base(wfs_url, bounds, filterOptions)
        {
        }

        public override void Read()
        {
            readWFS();
        }

        public void readWFS()
        {
            try
            {
                // OGR drivers are registered before the lookup; the WFS driver then opens FilePath
                // read-only, which is what the update flag 0 means.
                Ogr.RegisterAll();
                Driver drv = Ogr.GetDriverByName("WFS");
                DataSource data_source = drv.Open(FilePath, 0);

                List<Mivolor.Controls.Geometries.Geometry> planar_graph = new List<Mivolor.Controls.Geometries.Geometry>();

                for (int i = 0; i < data_source.GetLayerCount(); i++)
                {
                    OSGeo.OGR.Layer layer = data_source.GetLayerByIndex(i);

                    string prj4 = "";
                    layer.GetSpatialRef().ExportToProj4(out prj4);
                    // Each layer overwrites _projection, so when there are several layers the last
                    // one's spatial reference is what remains.
                    _projection = new ProjectionOsr(ProjectionOsr.DefType.PROJ4, prj4);

                    // The filter takes minX, minY, maxX, maxY, so Bounds.Left, Bottom, Right and
                    // Top supply the rectangle that limits which features ReportLayer sees.
                    layer.SetSpatialFilterRect(Bounds.Left, Bounds.Bottom, Bounds.Right, Bounds.Top);
                    
                    ReportLayer(planar_graph, layer);
                }
                // The collected geometries are published only after all layers are read; an
                // exception goes to the logger and leaves _geometries as it was.
                _geometries = planar_graph.AsReadOnly();
                data_source.Dispose();
            }
            catch (Exception ex)
            {
                ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error reading vector file " + FilePath + ": " + ex.Message);
            }
        }

        public static OperationResult checkVectorProjection(string _wfs_url, ProjectionOsr srcPrj)
        {
            lock (lockObject)
            {
                try
                {
                    Ogr.RegisterAll();

                    DataSource data_source = Ogr.Open(_wfs_url, 0);
                    if (data_source == null)
                    {
                        ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error opening vector file " + _wfs_url);
                        return OperationResult.EXCEPTION;
                    }

                    Driver drv = data_source.GetDriver();
                    if (drv == null)
                    {
                        ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error loading vector file driver" + _wfs_url);
                        return OperationResult.EXCEPTION;
                    }

                    OSGeo.OGR.Layer layer = data_source.GetLayerByIndex(0);

                    OSGeo.OGR.Feature first_feat = null;
                    // Passing 1 forces the count to be computed; with more than one feature the
                    // feature with FID 1 is sampled, otherwise FID 0.
                    if (layer.GetFeatureCount(1) > 1)
                    {
                        first_feat = layer.GetFeature(1);
                    }
                    else
                    {
                        first_feat = layer.GetFeature(0);
                    }

                    OSGeo.OGR.Geometry geom = first_feat.GetGeometryRef();
                    double x = 0, y = 0;
                    // Descends at most two levels of sub-geometries to find a first vertex. A line
                    // has points directly, a polygon's points sit in its first ring, and a
                    // multipolygon's points sit in the first ring of its first polygon.
                    if (geom.GetPointCount() > 0)
                    {
                        x = geom.GetX(0);
                        y = geom.GetY(0);
                    }
                    else
                    {
                        OSGeo.OGR.Geometry geom1 = geom.GetGeometryRef(0);
                        if (geom1.GetPointCount() > 0)
                        {
                            x = geom1.GetX(0);
                            y = geom1.GetY(0);
                        }
                        else
                        {
                            OSGeo.OGR.Geometry geom2 = geom1.GetGeometryRef(0);
                            x = geom2.GetX(0);
                            y = geom2.GetY(0);
                        }
                    }

                    data_source.Dispose();

                    Coordinate coordinate = new Coordinate(x, y, 0);
                    bool bResult = checkProjection(coordinate, srcPrj);

                    // Returns SUCCESS when checkProjection accepts the sampled coordinate for
                    // srcPrj and OVERFLOW when it does not; open, driver and other failures return
                    // EXCEPTION.
                    return bResult ? OperationResult.SUCCESS : OperationResult.OVERFLOW;
                }
                catch (Exception e)
                {
                    ControlLogger.Notify(EventType.EVENT_TYPE_TRACE_ERROR, "Error checking vector file " + _wfs_url + " projection " + srcPrj.Proj4 + ": " + e.Message);
                    return OperationResult.EXCEPTION;
			    }
            }
        }
    }
}

// Stand-in for CALTALOR.BDataLoader of the imaging SDK, which can't be had: the loader of a map's
// data sources, their ortho tiles, data information and discrete images. The work is done by the
// plain engine (QuaveniaEngine.cs): server accounts sign in, licensed libraries never open.
using System;
using System.Collections.Generic;
using System.Drawing;

namespace CALTALOR
{
    public delegate void DataSourceUpdatedHandler(object sender, DataSourceEventArgs e);

    /// <summary>
    /// A data source that was added to a loader.
    /// </summary>
    public class DataSourceEventArgs : EventArgs
    {
        public readonly string DataSource;

        public DataSourceEventArgs(string dataSource)
        {
            DataSource = dataSource;
        }
    }

    /// <summary>
    /// Loads imagery from the data sources given to it.
    /// </summary>
    public class BDataLoader
    {
        private readonly List<string> _dataSources = new List<string>();
        private readonly List<string> _accounts = new List<string>();

        /// <summary>
        /// Occurs when a data source was added.
        /// </summary>
        public event DataSourceUpdatedHandler DataSourceUpdated;

        /// <summary>
        /// Opens a data source ("blomurbex3dserver:user:password[@server=...]" or "blomlib:path")
        /// and adds it to the loader.
        /// </summary>
        /// <returns>If the data source opened, BL_SUCCESS; otherwise an error type.</returns>
        public BLerror AddDataSource(string dataSource)
        {
            string account;
            BLerror err = QuaveniaEngine.OpenDataSource(dataSource, out account);
            if (err != BLerror.BL_SUCCESS)
                return err;
            lock (_dataSources)
            {
                _dataSources.Add(dataSource);
                _accounts.Add(account);
            }
            if (DataSourceUpdated != null)
                DataSourceUpdated(this, new DataSourceEventArgs(dataSource));
            return BLerror.BL_SUCCESS;
        }

        /// <summary>
        /// Lists the data sources of the loader.
        /// </summary>
        public BLerror GetDataSources(out List<string> dataSources)
        {
            lock (_dataSources)
                dataSources = new List<string>(_dataSources);
            return BLerror.BL_SUCCESS;
        }

        private bool IsOpen
        {
            get { lock (_dataSources) return _dataSources.Count > 0; }
        }

        /// <summary>
        /// Loads the base layer's ortho tile of a quadtree key.
        /// </summary>
        public BLerror LoadOrthoBaseLayer(out Bitmap image, string quadTreeKey, string baselayer, BLorientation orientation, string crs, string dateFilter)
        {
            image = null;
            if (!IsOpen)
                return BLerror.BL_ERROR_NOT_INITIALIZED;
            return QuaveniaEngine.DrawOrthoTile(out image, quadTreeKey, baselayer, orientation, false);
        }

        /// <summary>
        /// Loads an overlay layer's ortho tile of a quadtree key.
        /// </summary>
        public BLerror LoadOrthoOverlay(out Bitmap image, string quadTreeKey, string layer, BLorientation orientation, string crs, string dateFilter)
        {
            image = null;
            if (!IsOpen)
                return BLerror.BL_ERROR_NOT_INITIALIZED;
            return QuaveniaEngine.DrawOrthoTile(out image, quadTreeKey, layer, orientation, true);
        }

        /// <summary>
        /// Sends the copyright of the data at a location to the receiver.
        /// </summary>
        public BLerror GetDataInformation(BAttributesReceiver receiver, BLdatatype type, string layer, BLorientation orientation, double lon, double lat, int zoom)
        {
            return GetDataInformation(receiver, type, layer, orientation, lon, lat, zoom, string.Empty, null);
        }

        /// <summary>
        /// Sends the copyright of the data at a location, and the dates range of a date filter
        /// ("from-to"), to the receiver.
        /// </summary>
        public BLerror GetDataInformation(BAttributesReceiver receiver, BLdatatype type, string layer, BLorientation orientation, double lon, double lat, int zoom,
            string crs, string dateFilter)
        {
            if (!IsOpen)
                return BLerror.BL_ERROR_NOT_INITIALIZED;
            lock (_dataSources)
                receiver.SetAttribute("copyright", new string[] { "QUAVENIA stand-in imagery for " + string.Join(", ", _accounts) });
            string[] dates = (dateFilter ?? string.Empty).Split('-');
            if (dates.Length == 2)
                receiver.SetAttribute("dates-range", dates);
            return BLerror.BL_SUCCESS;
        }

        /// <summary>
        /// Calculates the ground elevation (in meters) at a world point.
        /// </summary>
        public BLerror CalculateElevation(ref double elevation, double x, double y, string crs)
        {
            double mx, my;
            if (!IsOpen)
                return BLerror.BL_ERROR_NOT_INITIALIZED;
            if (!QuaveniaEngine.ToMercator(crs, x, y, out mx, out my))
                return BLerror.BL_ERROR_UNSPECIFIED;
            // The engine's ground is level at elevation 0.
            elevation = 0;
            return BLerror.BL_SUCCESS;
        }

        /// <summary>
        /// Loads the discrete image that shows a world point in the given orientation.
        /// </summary>
        public BLerror LoadDiscreteImage(out BDiscreteImage image, double x, double y, string crs, BLorientation orientation, string date)
        {
            image = null;
            if (!IsOpen)
                return BLerror.BL_ERROR_NOT_INITIALIZED;
            int handle;
            BLerror err = QuaveniaEngine.OpenDiscreteImage(out handle, x, y, crs, orientation, date);
            if (err != BLerror.BL_SUCCESS)
                return err;
            image = new BDiscreteImage(handle);
            // The wrapper holds its own reference now.
            QuaveniaEngine.Release(handle);
            return BLerror.BL_SUCCESS;
        }
    }
}

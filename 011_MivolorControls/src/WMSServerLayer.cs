/*
 * Holds the description of one layer offered by a WMS server: name, title, abstract, online
 * resources, formats, EPSG codes, styles, WGS84 bounds and an ID. Child layers go into Items, so a
 * server's layers can form a tree. Both constructors fill name, title and abstract and create an
 * empty Items collection, and the second also keeps the WmsRasterServerLayer it was built from.
 * The list properties stay null until assigned.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace Mivolor.Controls
{
    /// <summary>
    /// When an instance is serialized, every field, including the wrapped client layer, must be of
    /// a serializable type.
    /// </summary>
    [Serializable]
    public class WMSServerLayer
    {
        private string _name;

        private string _title;

        private string _abstract;

        private List<WMSClient.WmsOnlineResource> _onlineResource;

        private List<string> _mimetype;

        private List<string> _epsg;

        private List<WMSClient.WmsLayerStyle> _style;

        /// <summary>
        /// Child layers; an ObservableCollection notifies bound views when entries are added or
        /// removed.
        /// </summary>
        private ObservableCollection<WMSServerLayer> items;

        private WMSClient.WmsRasterServerLayer _wmsServerLayer;

        private Bounds _WGS84Bounds;

        private int _id;

        /// <summary>
        /// Used without a client layer, so WmsServerLayer stays null until set.
        /// </summary>
        public WMSServerLayer(string name, string title, string abstracto)
        {
            _name = name;
            _title = title;
            _abstract = abstracto;

            items = new ObservableCollection<WMSServerLayer>();
        }

        /// <summary>
        /// Copies the three texts once, so later changes on wmsServerLayer do not reach them; a
        /// null argument throws on the first access.
        /// </summary>
        public WMSServerLayer(WMSClient.WmsRasterServerLayer wmsServerLayer)
        {
            _name = wmsServerLayer.Name;
            _title = wmsServerLayer.Title;
            _abstract = wmsServerLayer.Abstract;

            items = new ObservableCollection<WMSServerLayer>();

            _wmsServerLayer = wmsServerLayer;
        }

        public string Name
        {
            get { return _name; }
            set { _name = value; }
        }

        public string Title
        {
            get { return _title; }
            set { _title = value; }
        }

        public string Abstract
        {
            get { return _abstract; }
            set { _abstract = value; }
        }

        public List<WMSClient.WmsOnlineResource> OnlineResource
        {
            get { return _onlineResource; }
            set { _onlineResource = value; }
        }

        public List<string> Mimetype
        {
            get { return _mimetype; }
            set { _mimetype = value; }
        }

        public List<string> EPSG
        {
            get { return _epsg; }
            set { _epsg = value; }
        }

        public List<WMSClient.WmsLayerStyle> Style
        {
            get { return _style; }
            set { _style = value; }
        }

        public ObservableCollection<WMSServerLayer> Items
        {
            get { return items; }
            set { items = value; }
        }

        public WMSClient.WmsRasterServerLayer WmsServerLayer
        {
            get { return _wmsServerLayer; }
            set { _wmsServerLayer = value; }
        }

        public Bounds WGS84Bounds
        {
            get { return _WGS84Bounds; }
            set { _WGS84Bounds = value; }
        }

        /// <summary>
        /// Neither constructor sets it, so it is 0 until assigned.
        /// </summary>
        public int ID
        {
            get { return _id; }
            set { _id = value; }
        }
    }
}

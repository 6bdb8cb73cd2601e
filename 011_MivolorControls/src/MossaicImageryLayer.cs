using System;
using System.Windows;
using System.Windows.Controls;
using System.Drawing;
using System.Drawing.Drawing2D;
using CALTALOR;
using System.Windows.Forms;

namespace Mivolor.Controls
{
    public class MossaicImageryLayer : TileGridBasedLayer
    {
        #region Properties

        /// <summary>
        /// Setting this also recomputes the loader-side orientation, so the two stay consistent
        /// when changed through this property.
        /// </summary>
        public OrientationType OrientationType
        {
            get
            {
                return _OrientationType;
            }
            set
            {
                _OrientationType = value;
                _orientation = QUAVENIAContentProvider.ToQUAVENIAOrientation(value);
            }
        }

        /// <summary>
        /// Layer name passed to the loader on every ortho request and to discrete overlay loads;
        /// changing it does not clear tiles already cached.
        /// </summary>
        public string Baselayer
        {
            get
            {
                return _baselayer;
            }
            set
            {
                _baselayer = value;
            }
        }

        /// <summary>
        /// Fixed at construction; it decides between the base-layer and overlay loader calls and
        /// the background colour.
        /// </summary>
        public bool IsBaselayer
        {
            get
            {
                return _isBaselayer;
            }
        }

        /// <summary>
        /// Passed unchanged to the loader with every mosaic tile request; already cached tiles are
        /// not reloaded when it changes.
        /// </summary>
        public string DateFilter
        {
            get
            {
                return _dateFilter;
            }
            set
            {
                _dateFilter = value;
            }
        }

        public override bool IsEmpty
        {
            get { return false; }
        }

        /// <summary>
        /// Setting this writes only the loader-side value; OrientationType keeps its previous
        /// value.
        /// </summary>
        public BLorientation Orientation
        {
            get
            {
                return _orientation;
            }
            set
            {
                _orientation = value;
            }
        }

        #endregion

        #region Fields
        private BDataLoader _dataLoader;
        private bool _isBaselayer;
        private BLorientation _orientation;
        private OrientationType _OrientationType;
        private string _baselayer;
        private string _projectionName;
        private string _dateFilter;

        #endregion

        #region Constructor

        /// <summary>
        /// The orientation argument is stored in both forms, converted once here for the loader.
        /// </summary>
        public MossaicImageryLayer(MapContext mapContext, BDataLoader dataLoader, bool isBaselayer, OrientationType orientation, string dateFilter, string baselayer, string projectionName) 
            : base(mapContext)
        {
            _dataLoader = dataLoader;
            _isBaselayer = isBaselayer;
            _orientation = QUAVENIAContentProvider.ToQUAVENIAOrientation(orientation);
            _OrientationType = orientation;
            _baselayer = baselayer;
            _projectionName = projectionName;
            _dateFilter = dateFilter;
            // The loader's event holds a reference to this layer until the map removes it. Any
            // data-source change clears all cached tiles.
            _dataLoader.DataSourceUpdated += new DataSourceUpdatedHandler(DataLoader_DataSourceUpdated);
        }


        #endregion

        #region Events handler

        /// <summary>
        /// Clears every cached, requested and paused tile so the next paint fetches from the
        /// updated source.
        /// </summary>
        private void DataLoader_DataSourceUpdated(object sender, DataSourceEventArgs e)
        {
            Invalidate();
        }

        /// <summary>
        /// Removing before adding keeps a single subscription even though the constructor already
        /// subscribed; .NET delegates compare equal by target and method, so the removal matches
        /// the earlier handler.
        /// </summary>
        public override void Initialize()
        {
            _dataLoader.DataSourceUpdated -= new DataSourceUpdatedHandler(DataLoader_DataSourceUpdated);
            _dataLoader.DataSourceUpdated += new DataSourceUpdatedHandler(DataLoader_DataSourceUpdated);
        }

        /// <summary>
        /// Called by Map.RemoveLayer. The loader outlives the layer and must not keep it alive.
        /// </summary>
        public override void Uninitialize()
        {
            _dataLoader.DataSourceUpdated -= new DataSourceUpdatedHandler(DataLoader_DataSourceUpdated);
        }

        #endregion


        /// <summary>
        /// A base layer paints opaque black behind missing tiles; an overlay stays transparent so
        /// layers beneath show through.
        /// </summary>
        protected override Color BaseColor
        {
            get
            {
                if (!_isBaselayer)
                    return Color.Transparent;

                return Color.Black;
            }
        }


        #region TileGridBasedLayer OverRide

        /// <summary>
        /// Any exception from the loader is swallowed and the method returns bitmap as it stands,
        /// null unless the loader assigned it; the caller treats null as "no tile yet" and requests
        /// it again on a later paint.
        /// </summary>
        protected override Bitmap LoadMosaicTile(OrientationType orientation, TileID tileID)
        {
            Bitmap bitmap = null;
            try
            {
                BLorientation localorientation = _orientation;
                // BL_RO means "follow the view": the orientation requested for this tile replaces
                // the layer's own value.
                if (_orientation == BLorientation.BL_RO)
                    localorientation = QUAVENIAContentProvider.ToQUAVENIAOrientation(orientation);
                // Below zoom 16 only BL_OO is requested, whatever was chosen above; e.g. a West
                // view at zoom 15 still asks for BL_OO.
                if (tileID.Zoom < 16)
                    localorientation = BLorientation.BL_OO;
                if (_dataLoader != null)
                {
                    if (_isBaselayer)
                        _dataLoader.LoadOrthoBaseLayer(out bitmap, tileID.MosaicQuadTreeKey, _baselayer, localorientation, _projectionName, _dateFilter);
                    else
                        _dataLoader.LoadOrthoOverlay(out bitmap, tileID.MosaicQuadTreeKey, _baselayer, localorientation, _projectionName, _dateFilter);
                }
                return bitmap;
            }
            catch (Exception)
            {
                return bitmap;
            }
        }

        protected override Bitmap LoadDiscreteTile(DiscreteImageInfo discreteImageInfo, TileID tileID)
        {
            // A base layer asks for the discrete image itself (null layer name); an overlay asks
            // for its named layer on the same tile.
            if (_isBaselayer)
                return discreteImageInfo.LoadImageTile(tileID.Zoom, tileID.X, tileID.Y, null);
            else
                return discreteImageInfo.LoadImageTile(tileID.Zoom, tileID.X, tileID.Y, _baselayer);
        }

        #endregion

        /// <summary>
        /// Reads from the mode's loader rather than the layer's own. All three outputs stay null
        /// when that loader is null, or in a non-mosaic view without discrete image info.
        /// </summary>
        public void GetCopyright(MapMode mapMode, out string copyright, out string minDate, out string maxDate, int zoom, double lon, double lat)
        {
            copyright = null;
            minDate = null;
            maxDate = null;

            BDataLoader dataLoader = mapMode.DataLoader;

            if (dataLoader != null)
            {
                if (mapMode.View == ViewType.Mosaic)
                {
                    DataInformationAttributesReceiver information = new DataInformationAttributesReceiver();
                    BLorientation localOrientation = _orientation;
                    if (_orientation == BLorientation.BL_RO)
                        localOrientation = QUAVENIAContentProvider.ToQUAVENIAOrientation(mapMode.Orientation);
                    if (zoom < 16)
                        localOrientation = BLorientation.BL_OO;

                    dataLoader.GetDataInformation(information, BLdatatype.BL_DATAORTHO, _baselayer, localOrientation, lon, lat, zoom);
                    copyright = information.Copyright;
                    minDate = information.MinDate;
                    maxDate = information.MaxDate;
                }
                else
                {
                    DiscreteImageInfo discreteImageInfo = mapMode.DiscreteImageInfo;
                    if (discreteImageInfo != null)
                    {
                        DataInformationAttributesReceiver information = new DataInformationAttributesReceiver();
                        discreteImageInfo.GetDataInformation(information);
                        copyright = information.Copyright;
                        minDate = information.MinDate;
                        maxDate = information.MaxDate;
                    }
                }
            }
        }

        /// <summary>
        /// Dispose blocks until background tile loads counted by the base class have finished.
        /// </summary>
        ~MossaicImageryLayer()
        {
            Dispose();
        }

        /// <summary>
        /// The clone gets the same loader and settings but starts with an empty tile cache and its
        /// own event subscription from the constructor; the orientation is converted back from the
        /// loader form.
        /// </summary>
        public override object Clone()
        {
            return new MossaicImageryLayer(this.MapContext, _dataLoader, _isBaselayer, QUAVENIAContentProvider.FromQUAVENIAOrientation(_orientation), _dateFilter, _baselayer, _projectionName);
        }
    }
}

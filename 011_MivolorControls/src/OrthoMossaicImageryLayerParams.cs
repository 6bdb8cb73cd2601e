using System;
using Mivolor.Controls.Controls.Utils;
using CALTALOR;

namespace Mivolor.Controls
{
    /// <summary>A class implementing IMossaicImageryLayerParams for use with <see cref="OrthoMossaicImageryLayer"/>.<br/>
    /// This class is used internally and won't be exposed to users of the library.</summary>
    class OrthoMossaicImageryLayerParams : IMossaicImageryLayerParams
    {
        private BDataLoader _dataLoader;
        private bool _isBaselayer;
        private BLorientation _orientation;
        private string _baselayer;
        private string _projectionName;
        private string _dateFilter;

        /// <summary>Initializes a new instance of the <see cref="OrthoMossaicImageryLayerParams"/> class.</summary>
        /// <param name="dataLoader">The data loader.</param>
        /// <param name="isBaselayer">true if the layer displays the base layer.</param>
        /// <param name="orientation">The orientation.</param>
        /// <param name="dateFilter">The date range</param>
        /// <param name="baselayer">The baselayer.</param>
        /// <param name="projectionName"> The name of the projection.</param>
        public OrthoMossaicImageryLayerParams(BDataLoader dataLoader, bool isBaselayer, OrientationType orientation, string dateFilter, string baselayer, string projectionName)
        {
            this._dataLoader = dataLoader;
            this._isBaselayer = isBaselayer;
            // The orientation is stored in the data loader's own enum, so loading and comparing
            // need no conversion; the Orientation property converts it back.
            this._orientation = QUAVENIAContentProvider.ToQUAVENIAOrientation(orientation);
            this._baselayer = baselayer;
            this._projectionName = projectionName;
            this._dateFilter = dateFilter;
        }

        ///<summary>Gets the view  that is Interior, Exterior or Mosaic.</summary>
        /// <value>The view.</value>
        public override ViewType View { get { return ViewType.Mosaic; } }

        /// <summary>Gets a boolean value indicating if the layer displays the base layer or the modified layer.</summary>
        /// <value><c>true</c> if <see cref="IsBaseLayer"/>; otherwise, <c>false</c>.</value>
        public override bool IsBaseLayer { get { return _isBaselayer; } }

        ///<summary>Gets the orientation of the imagery.</summary>
        /// <value>The orientation.</value>
        public override OrientationType Orientation { get { return QUAVENIAContentProvider.FromQUAVENIAOrientation(_orientation); } }

        /// <summary>A date filter of imagery acquisition dates, eg: 01/01/2008-01/01/2009.</summary>
        /// <value>The date filter.</value>
        public override string DateFilter { get { return _dateFilter; } }
        #region IMossaicImageryLayer Members

        /// <summary>Loads the corresponding image for the given tile.</summary>
        /// <param name="tileID">The tile ID.</param>
        /// <returns>Bitmap instance containing the tile.</returns>
        [Obsolete("Use the WPF version LoadTile2 instead")]
        public override System.Drawing.Bitmap LoadTile(TileID tileID)
        {
            System.Drawing.Bitmap bmp = null;
            BLorientation orientation = this._orientation;

            // Below zoom 16 the requested orientation is replaced by BLOR_BOTH, so low zoom levels
            // always load regardless of the chosen orientation.
            if (tileID.Zoom < 16)
            {
                orientation = BLorientation.BLOR_BOTH;
            }

            // With no data loader nothing is loaded and null is returned.
            if (this._dataLoader != null)
                this._dataLoader.LoadOrthoBaseLayer(out bmp,
                    tileID.MosaicQuadTreeKey, this._baselayer, orientation, this._projectionName, _dateFilter);

            return bmp;
        }

        public override System.Windows.Media.Imaging.BitmapSource LoadTile2(TileID tileID)
        {
            System.Drawing.Bitmap bmp = null;
            BLorientation orientation = this._orientation;

            if (tileID.Zoom < 16)
            {
                orientation = BLorientation.BLOR_BOTH;
            }

            // The same zoom rule as LoadTile applies here; a missing loader leaves bmp null before
            // conversion.
            if (this._dataLoader != null)
                this._dataLoader.LoadOrthoBaseLayer(out bmp,
                    tileID.MosaicQuadTreeKey, this._baselayer, orientation, this._projectionName, _dateFilter);

            return BitmapUtils.BitmapToSource(bmp);
        }


        /// <summary>Gets the copyright and date range for the location and zoom specified.</summary>
        /// <param name="copyright">The copyright.</param>
        /// <param name="minDate">The minimum date.</param>
        /// <param name="maxDate">The maximum date.</param>
        /// <param name="zoom">The zoom.</param>
        /// <param name="lon">The lon.</param>
        /// <param name="lat">The lat.</param>
        public override void GetCopyright(out string copyright, out string minDate, out string maxDate, int zoom, double lon, double lat)
        {
            if (this._dataLoader != null)
            {
                DataInformationAttributesReceiver attributes = new DataInformationAttributesReceiver();
                BLorientation orientation = this._orientation;
                if (zoom < 16)
                {
                    orientation = BLorientation.BLOR_BOTH;
                }
                // The projection name is not passed here; the empty string is sent in its place.
                this._dataLoader.GetDataInformation(
                    attributes, BLdatatype.BLOR_ORTHO, this._baselayer, orientation, lon, lat, zoom, string.Empty, _dateFilter);

                copyright = attributes.Copyright;
                minDate = attributes.MinDate;
                maxDate = attributes.MaxDate;
            }
            else
            {
                // Out parameters must be assigned on every path, so all three are null when there
                // is no loader.
                copyright = null;
                minDate = null;
                maxDate = null;
            }
        }
        #endregion

        #region IMossaicImageryLayerParams Members

        /// <summary>Determines whether two <see cref="IMossaicImageryLayerParams"/> are the same.</summary>
        /// <param name="other">The other instance.</param>
        /// <returns>true if the specified parameters are the same; false otherwise.</returns>
        public override bool Equals(IMossaicImageryLayerParams other)
        {
            // An exact type match is required, so a subclass instance never compares equal.
            if (other == null || GetType() != other.GetType())
            {
                return false;
            }
            else
            {
                OrthoMossaicImageryLayerParams data = other as OrthoMossaicImageryLayerParams;
                // The data loader and the base layer flag are not compared, so two instances that
                // differ only in those count as equal.
                return this._orientation == data._orientation &&
                       this._baselayer == data._baselayer &&
                       this._projectionName == data._projectionName &&
                       this._dateFilter == data._dateFilter;
            }
        }

        /// <summary>
        /// Returns a <see cref="T:System.String"></see> that represents the current <see cref="T:System.Object"></see>.
        /// </summary>
        /// <returns>
        /// A <see cref="T:System.String"></see> that represents the current <see cref="T:System.Object"></see>.
        /// </returns>
        public override string ToString()
        {
            // Orientation prints as the loader enum name, not as OrientationType.
            return "Ortho:" + this._orientation + ":" + this._baselayer + ":" + this._projectionName + ":" + this._dateFilter;
        }

        public override bool IsValid()
        {
            return true;
        }
        #endregion

        /// <summary>
        /// Releases unmanaged resources and performs other cleanup operations before the
        /// <see cref="OrthoMossaicImageryLayerParams"/> is reclaimed by garbage collection.
        /// </summary>
        ~OrthoMossaicImageryLayerParams()
        {
            // Dispose does nothing, so the finalizer only adds finalization cost.
            Dispose();
        }

        public override void Dispose()
        {
            return;
        }
    }
}

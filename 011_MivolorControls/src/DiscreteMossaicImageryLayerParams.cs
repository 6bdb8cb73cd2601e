using System;
using System.Drawing;
using System.Threading;
using CALTALOR;

namespace Mivolor.Controls {
    internal class DiscreteMossaicImageryLayerParams : IMossaicImageryLayerParams {
        /// <summary>
        /// Timeout in milliseconds for every lock request; ReaderWriterLock throws an
        /// ApplicationException if the wait runs out.
        /// </summary>
        private const int READ_WRITE_LOCK_TIMEOUT = 60000;
        private DiscreteImageInfo _discreteImageInfo;
        private string _id, _dateFilter;
        private OrientationType _orientation;
        private ReaderWriterLock rwl = new ReaderWriterLock();

        /// <summary>
        /// Nothing in the class changes this field, so IsBaseLayer is always true.
        /// </summary>
        private bool _isBaselayer = true;

        public DiscreteMossaicImageryLayerParams(DiscreteImageInfo discreteImageInfo, string dateFilter) {
            rwl.AcquireWriterLock(READ_WRITE_LOCK_TIMEOUT);
            try {
                _discreteImageInfo = discreteImageInfo;
                // Id and orientation are copied out here because Equals and ToString read them
                // without the lock and after the info may be gone.
                _id = _discreteImageInfo.ObliqueID;
                // Converts the provider's orientation value to the map's OrientationType.
                _orientation = QUAVENIAContentProvider.FromQUAVENIAOrientation(_discreteImageInfo.Orientation);
                _dateFilter = dateFilter;
            }
            finally {
                rwl.ReleaseWriterLock();
            }
        }

        public override ViewType View { get { return ViewType.Discrete; } }
        public override OrientationType Orientation { get { return _orientation; } }
        public override string DateFilter { get { return _dateFilter; } }
        public override bool IsBaseLayer { get { return _isBaselayer; } }

        public DiscreteImageInfo DiscreteImageInfo { get { return _discreteImageInfo; } }

        [Obsolete("Use the WPF version LoadTile2 instead")]
        public override Bitmap LoadTile(TileID tileID) {
            rwl.AcquireReaderLock(READ_WRITE_LOCK_TIMEOUT);
            try {
                // The info is null once Dispose has run.
                if (_discreteImageInfo == null)
                    return null;
                return _discreteImageInfo.LoadImageTile(tileID.Zoom, tileID.X, tileID.Y, null);
            }
            finally {
                rwl.ReleaseReaderLock();
            }
        }

        public override System.Windows.Media.Imaging.BitmapSource LoadTile2(TileID tileID) {
            rwl.AcquireReaderLock(READ_WRITE_LOCK_TIMEOUT);
            try {
                if (_discreteImageInfo == null)
                    return null;
                return _discreteImageInfo.LoadImageTileAsBitmapSource(tileID.Zoom, tileID.X, tileID.Y, null); ;
            }
            finally {
                rwl.ReleaseReaderLock();
            }
        }


        public override void GetCopyright(out string copyright, out string minDate, out string maxDate,
                                          int zoom, double lon, double lat) {
            rwl.AcquireReaderLock(READ_WRITE_LOCK_TIMEOUT);
            try {
                // Out parameters must be set on every path; they stay null if the info is gone or
                // the lookup fails.
                copyright = null;
                minDate = null;
                maxDate = null;
                if (_discreteImageInfo != null) {
                    DataInformationAttributesReceiver doi = new DataInformationAttributesReceiver();
                    CALTALOR.BLerror error = _discreteImageInfo.BDiscreteImage.GetDataInformation(doi);
                    // Values are copied only on NO_ERROR; any other code leaves all three null.
                    if (error == CALTALOR.BLerror.NO_ERROR) {
                        copyright = doi.Copyright;
                        minDate = doi.MinDate;
                        maxDate = doi.MaxDate;
                    }
                }
            }
            finally {
                rwl.ReleaseReaderLock();
            }
        }

        public override bool Equals(IMossaicImageryLayerParams other) {
            // Exact type comparison, so instances of a derived type never count as equal.
            if (other == null || this.GetType() != other.GetType())
                return false;
            DiscreteMossaicImageryLayerParams d = other as DiscreteMossaicImageryLayerParams;
            return _id.Equals(d._id);
        }

        public override string ToString() {
            return "DiscreteImage:" + _id;
        }

        public override bool IsValid() {
            rwl.AcquireReaderLock(READ_WRITE_LOCK_TIMEOUT);
            try {
                return _discreteImageInfo != null;
            }
            finally {
                rwl.ReleaseReaderLock();
            }
        }

        public override void Dispose() {
            rwl.AcquireWriterLock(READ_WRITE_LOCK_TIMEOUT);
            try {
                if (_discreteImageInfo != null) {
                    _discreteImageInfo.Dispose();
                    _discreteImageInfo = null;
                }
                // Stops the finalizer from calling Dispose again once disposal has already run.
                GC.SuppressFinalize(this);
            }
            finally {
                rwl.ReleaseWriterLock();
            }
        }

        /// <summary>
        /// Runs Dispose when the object is collected without having been disposed.
        /// </summary>
        ~DiscreteMossaicImageryLayerParams() {
            Dispose();
        }

    }
}

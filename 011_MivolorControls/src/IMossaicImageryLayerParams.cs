using System;
using System.Drawing;

namespace Mivolor.Controls
{
    /// <summary>
    /// What a mosaic imagery layer shows and how it loads its tiles: the ortho mosaic of a data
    /// loader (OrthoMossaicImageryLayerParams) or one oblique image (DiscreteMossaicImageryLayerParams).
    /// </summary>
    public abstract class IMossaicImageryLayerParams : IDisposable
    {
        /// <summary>Gets the view the imagery belongs to.</summary>
        public abstract ViewType View { get; }

        /// <summary>Gets the orientation of the imagery.</summary>
        public abstract OrientationType Orientation { get; }

        /// <summary>Gets the filter of imagery acquisition dates, eg: 01/01/2008-01/01/2009.</summary>
        public abstract string DateFilter { get; }

        /// <summary>Gets whether the imagery is the base layer rather than an overlay.</summary>
        public abstract bool IsBaseLayer { get; }

        /// <summary>Loads the image of a tile; null when there is none.</summary>
        public abstract Bitmap LoadTile(TileID tileID);

        /// <summary>WPF version of LoadTile.</summary>
        public abstract System.Windows.Media.Imaging.BitmapSource LoadTile2(TileID tileID);

        /// <summary>Gets the copyright and date range of the imagery for the location and zoom specified.</summary>
        public abstract void GetCopyright(out string copyright, out string minDate, out string maxDate, int zoom, double lon, double lat);

        /// <summary>Determines whether two parameter sets show the same imagery.</summary>
        public abstract bool Equals(IMossaicImageryLayerParams other);

        /// <summary>Gets whether the imagery can still be loaded.</summary>
        public abstract bool IsValid();

        public abstract void Dispose();
    }
}

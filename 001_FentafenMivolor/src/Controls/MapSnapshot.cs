/*
 * Holds the settings of one map view as a plain property bag: orientation, center point, zoom,
 * base layer, date filter, crosshair style, view type and a few flags. Each setter stores the
 * value it receives without validation or change notification, so a getter returns exactly what
 * was last assigned or the field default.
 */
using Fentafen.Mivolor.Projections;
using System.Xml.Serialization;

namespace Fentafen.Mivolor.Controls
{
    public class MapSnapshot
    {
        #region attributes
        /// <summary>
        /// Each snapshot starts with its own default-constructed crosshair style until a caller
        /// assigns another.
        /// </summary>
        private CrossHairStyle crossHairStyle = new CrossHairStyle();
        private OrientationType orientationType = OrientationType.Ortho;
        /// <summary>
        /// Until a center is assigned both coordinates are NaN, so any arithmetic or reprojection
        /// on an unset center yields NaN.
        /// </summary>
        private XY centerPoint = new XY(double.NaN,double.NaN);
        /// <summary>
        /// Defaults to 18; the setter accepts any int, including negatives, with no range check.
        /// </summary>
        private int zoom = 18;
        private bool isDisplayNorth = false;
        /// <summary>
        /// This field, the base layer and the discrete image ID start as null until assigned.
        /// </summary>
        private string dateFilter;
        private string baseLayer;
        /// <summary>
        /// Starts at the enum's zero value because no initializer is given.
        /// </summary>
        private ViewType mapViewType;
        /// <summary>
        /// This is the only flag that defaults to true; isDisplayNorth and isBlocked start false.
        /// </summary>
        private bool isIntelligent = true;
        private string discreteImageID;
        private bool isBlocked;


        public MapSnapshot() { }
        #endregion
        public OrientationType Orientation
        {
            get { return orientationType; }
            set
            {
                this.orientationType = value;
            }
        }

        public string DateFilter
        {
            get { return dateFilter; }
            set
            {
                dateFilter = value;
            }
        }
        public string BaseLayer
        {
            get { return baseLayer; }
            set
            {
                baseLayer = value;
            }
        }
        public bool IsDisplayNorth
        {
            get { return isDisplayNorth; }
            set
            {
                isDisplayNorth = value;
            }
        }
        public CrossHairStyle CrossHairStyle
        {
            get { return this.crossHairStyle; }
            set
            {
                this.crossHairStyle = value;
            }
        }
        public XY CenterPoint
        {
            get { return this.centerPoint; }
            set
            {
                this.centerPoint = value;
            }
        }
        public ViewType MapViewType
        {
            get { return mapViewType; }
            set
            {
                mapViewType = value;
            }
        }
        public int Zoom
        {
            get { return this.zoom; }
            set
            {
                this.zoom = value;
            }
        }
        public string DiscreteImageID
        {
            get { return discreteImageID; }
            set { discreteImageID = value; }
        }
        public bool IsBlocked
        {
            get { return isBlocked; }
            set
            {
                isBlocked = value;
            }
        }
        public bool IsIntelligent
        {
            get { return isIntelligent; }
            set { isIntelligent = value; }
        }
    }
}

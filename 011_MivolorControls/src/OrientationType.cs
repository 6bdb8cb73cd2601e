using System;

namespace Mivolor.Controls
{
    /// <summary>
    /// Orientation types for the image (imagemap)
    /// </summary>
    [Flags]
    [Serializable()]
    public enum OrientationType
    {
        /// <summary>
        /// Image is to be shown as captured, but algorithms are made
        /// to determine correct orientation
        /// </summary>
        Any		= 0,

        /// <summary>
        /// Image is to be shown as captured (i.e. not rotated)
        /// </summary>
        Ortho	= 1,

        /// <summary>
        /// Image is to be shown rotated 360 degrees
        /// </summary>
        North	= 2,

        /// <summary>
        /// Image is to be shown rotated 360+180 = (180 degrees)
        /// </summary>
        South	= 3,

        /// <summary>
        /// Image is to be shown rotated 360-90 = (270 degrees)
        /// </summary>
        West	= 4,

        /// <summary>
        /// Image is to be shown rotated 360+90 = (90 Dgrees)
        /// </summary>
        East	= 5,

        /// <summary>
        /// Image is to be shown as taken looking north-east
        /// </summary>
        NorthEast	= 6,

        /// <summary>
        /// Image is to be shown as taken looking south-east
        /// </summary>
        SouthEast	= 7,

        /// <summary>
        /// Image is to be shown in the orientation the user has chosen for the map
        /// </summary>
        FollowUserOrientation	= 8
    }
}

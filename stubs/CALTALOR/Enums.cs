// Stand-in for the result, orientation and data-type enums of the imaging SDK (CALTALOR), which
// can't be had. The parts name the same value differently from version to version; each such
// name is an alias of one value here.
namespace CALTALOR
{
    /// <summary>
    /// Result of an SDK call.
    /// </summary>
    public enum BLerror
    {
        BL_SUCCESS = 0,
        BL_NO_ERROR = BL_SUCCESS,
        NO_ERROR = BL_SUCCESS,
        NOERROR = BL_SUCCESS,
        ERR_NO_ERROR = BL_SUCCESS,
        BL_ERROR_UNSPECIFIED = 1,
        BL_ERROR_NOT_INITIALIZED = 2,
        BL_ERROR_NOT_FOUND = 3,
        BL_ERROR_DATA_SOURCE_WAS_FOUND_CORRUPTED = 4,
        BL_ERROR_NOT_ACCURATE = 5,
        BL_ERROR_CRITICAL_ERROR = 6,
        BL_USER_CANCEL = 7,
        ERR_LICENSE_EXPIRED = 8,
        ERR_LICENSE_CORRUPT = 9
    }

    /// <summary>
    /// Viewing direction of imagery.
    /// </summary>
    public enum BLorientation
    {
        /// <summary>No given direction: a layer in this orientation follows the requested one.</summary>
        BL_ORIENTATION_ANY = 0,
        BLO_NotDefined = BL_ORIENTATION_ANY,
        BLorientation_Any = BL_ORIENTATION_ANY,
        BL_RO = BL_ORIENTATION_ANY,
        BLO_North = 1,
        BLorientation_North = BLO_North,
        BLO_East = 2,
        BLorientation_East = BLO_East,
        BLO_South = 3,
        BLorientation_South = BLO_South,
        BLO_West = 4,
        BLorientation_West = BLO_West,
        /// <summary>Vertical (ortho) imagery.</summary>
        BLO_Chords = 5,
        BLorientation_Ortho = BLO_Chords,
        /// <summary>Ortho overview, used below zoom 16 whatever the orientation.</summary>
        BLOR_BOTH = 6,
        BL_OO = BLOR_BOTH
    }

    /// <summary>
    /// Kind of data an information request is about.
    /// </summary>
    public enum BLdatatype
    {
        BL_DATAORTHO = 0,
        BLOR_ORTHO = BL_DATAORTHO
    }
}

' Declares the enumerations; all are Friend except SelectionMode and LicenseType, which are
' Public.
#Region "enums"

Friend Enum Watermark
    None = 0
    Light = 1
    Medium = 2
    Heavy = 3
End Enum

Friend Enum LocationMeasurementProjection
    WGS84LatLon = 0
    Other = 1
End Enum

Friend Enum ExtractFileType
    JPEG = 0
    BMP = 1
    TIF = 2
    JPEG2000 = 3
End Enum

Friend Enum DistanceUnits
    Meters = 0
    Feet = 1
End Enum

Friend Enum View
    ORTHO = 0
    OBLIQUE = 1
End Enum

Friend Enum Layout
    Mono = 0
    Dual = 1
    Tri = 2
    Tetra = 3
    Penta = 4
End Enum

Friend Enum Language
    en = 0
    es = 1
    de = 2
    fr = 3
    it = 4
    nl = 5
    pt = 6
    da = 7
    no = 8
    fi = 9
    ro = 10
End Enum

Public Enum SelectionMode
    [File] = 0
    Folder
End Enum

Public Enum LicenseType
    DOMAIN = 1
    ''' <summary>
    ''' Implicitly 2; no member is 0, so a default LicenseType value has no name.
    ''' </summary>
    APP_CODE
End Enum

Friend Enum VerifyLicenseResult As Integer
    ''' <summary>
    ''' Success is 0, the default value; later members number 1 to 5 in order.
    ''' </summary>
    Success = 0
    MetadataFileNotFound
    InvalidLicense
    MissingLicense
    PathNotExists
    Unknown
End Enum


#End Region

' Converts coordinates between one projected system and spherical Web Mercator metres, passing
' through WGS84 longitude/latitude. The constructor builds both spatial references and two OSR
' CoordinateTransformation objects, one per direction, and keeps them for every later call. The
' Mercator step itself is computed by hand in each method. EPSG 27700 uses a built-in British
' National Grid definition whose grid-shift file is expected beside the assembly, while any other
' code is read from the PROJ.4 string.
Imports System.Reflection
Imports OSGeo.OSR


Public Class Reprojecter

    Private Const MERCATOR_A As Double = 6378137
    Private Const RAD2DEG As Double = 57.29577952
    Private Const DEG2RAD As Double = 0.0174532925199433

    Private Const wgs84SRstr As String = "+proj=longlat +ellps=WGS84 +datum=WGS84 +no_defs"
    Private _osgbSRstr As String = ""

    Private _wgs84SR As SpatialReference
    Private _otherSR As SpatialReference
    Private _ctToLatLon As CoordinateTransformation
    Private _ctFromLatLon As CoordinateTransformation
    Private _epsg As Integer
    Private _params As String

    Public Sub New(ByVal epsg As Integer, ByVal params As String)
        _epsg = epsg
        _params = params

        Dim executingAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim executablePath As String = System.IO.Path.GetDirectoryName(executingAssembly.Location)

        Dim ostn02path As String = System.IO.Path.Combine(executablePath, "OSTN02_NTv2.gsb")

        ' Hardcoded WKT for British National Grid, using the OSTN02 grid shift file.
        _osgbSRstr = "PROJCS[""OSGB 1936 / British National Grid"",GEOGCS[""OSGB 1936"",DATUM[""OSGB_1936"",SPHEROID[""Airy 1830"",6377563.396,299.3249646,AUTHORITY[""EPSG"",""7001""]],AUTHORITY[""EPSG"",""6277""],EXTENSION[""PROJ4_GRIDS"",""" & ostn02path & """]],PRIMEM[""Greenwich"",0,AUTHORITY[""EPSG"",""8901""]],UNIT[""degree"",0.01745329251994328,AUTHORITY[""EPSG"",""9122""]],AUTHORITY[""EPSG"",""4277""]],UNIT[""metre"",1,AUTHORITY[""EPSG"",""9001""]],PROJECTION[""Transverse_Mercator""],PARAMETER[""latitude_of_origin"",49],PARAMETER[""central_meridian"",-2],PARAMETER[""scale_factor"",0.9996012717],PARAMETER[""false_easting"",400000],PARAMETER[""false_northing"",-100000],AUTHORITY[""EPSG"",""27700""],AXIS[""Easting"",EAST],AXIS[""Northing"",NORTH]]"

        _wgs84SR = New SpatialReference("")
        _wgs84SR.ImportFromProj4(wgs84SRstr)

        _otherSR = New SpatialReference("")
        If epsg = 27700 Then
            _otherSR.ImportFromWkt(_osgbSRstr)
        Else
            _otherSR.ImportFromProj4(params)
        End If

        _ctToLatLon = New CoordinateTransformation(_otherSR, _wgs84SR)
        _ctFromLatLon = New CoordinateTransformation(_wgs84SR, _otherSR)
    End Sub

    Public Sub ReprojectToMercator(ByRef x As Double, ByRef y As Double)
        ' For 3785 the input is already Web Mercator, so the point is returned untouched; the same
        ' check in ReprojectFromMercator keeps the two methods symmetric.
        If _epsg = 3785 Then Return

        ' Three slots receive x, y and z from TransformPoint; the z passed in is 0.
        Dim test(2) As Double

        _ctToLatLon.TransformPoint(test, x, y, 0)

        ' 111319.4907932736 is MERCATOR_A times DEG2RAD, the metres per degree of longitude;
        ' latitude 0 gives tan(π/4) = 1, log 1 = 0, so y = 0.
        x = 111319.4907932736 * test(0)
        y = Reprojecter.MERCATOR_A * System.Math.Log(Math.Tan(Math.PI / 4 + Reprojecter.DEG2RAD * test(1) * 0.5))
    End Sub

    Public Sub ReprojectFromMercator(ByRef x As Double, ByRef y As Double)
        If _epsg = 3785 Then Return

        x = Reprojecter.RAD2DEG * x / Reprojecter.MERCATOR_A
        ' Inverse of the forward formula: y = 0 gives atan(1) = π/4 and latitude 0, and x =
        ' 111319.49 m gives 1 degree.
        y = Reprojecter.RAD2DEG * (Math.Atan(Math.Exp(y / Reprojecter.MERCATOR_A)) - Math.PI / 4) / 0.5

        Dim test(2) As Double
        _ctFromLatLon.TransformPoint(test, x, y, 0)

        x = test(0)
        y = test(1)
    End Sub

End Class

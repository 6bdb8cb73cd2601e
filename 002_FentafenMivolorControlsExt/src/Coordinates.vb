''' <summary>
''' A point and the projection that its X and Y are given in, as the go-to-coordinate dialog edits
''' it. A new value is at 0,0 in the map projection of the GIS (UserSettings.GISProjection*).
''' </summary>
Friend Class Coordinates

    Public Property X As Double
    Public Property Y As Double
    Public Property EPSG As Integer
    Public Property EPSGName As String
    Public Property EPSGParams As String

    Public Sub New()
        EPSG = UserSettings.GISProjectionEPSG
        EPSGName = UserSettings.GISProjectionName
        EPSGParams = UserSettings.GISProjectionParams
    End Sub

End Class

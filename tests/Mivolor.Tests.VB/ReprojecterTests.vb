''' <summary>
''' The conversion between the GIS map projection and the viewer's spherical Mercator.
''' </summary>
Public Class ReprojecterTests

    <Fact>
    Public Sub ReprojecterConvertsGisCoordinatesToAndFromMercator()
        Dim utm32 As New Reprojecter(32632, "+proj=utm +zone=32 +datum=WGS84 +units=m +no_defs")
        Dim x As Double = 500000
        Dim y As Double = 5540000
        utm32.ReprojectToMercator(x, y)
        Assert.Equal(1001875.41714, x, 2)
        Assert.Equal(6448408.94513, y, 2)
        utm32.ReprojectFromMercator(x, y)
        Assert.Equal(500000, x, 2)
        Assert.Equal(5540000, y, 2)
    End Sub

End Class

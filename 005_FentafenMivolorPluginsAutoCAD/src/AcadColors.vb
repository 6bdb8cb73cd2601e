''' <summary>
''' Turns an AutoCAD colour into the red, green and blue of a viewer pen. A true colour (and a
''' ByLayer or ByBlock colour) gives its own components; an index colour gives the colour of the
''' AutoCAD colour index: 1 to 9 the named colours, 10 to 249 a hue every 15 degrees in five
''' shades, full (even index) or pale (odd index), and 250 to 255 greys.
''' </summary>
Public Class AcadColors

    Public Function AcadColorToRed(ByVal color As Autodesk.AutoCAD.Interop.Common.AcadAcCmColor) As Integer
        Return ToRGB(color)(0)
    End Function

    Public Function AcadColorToGreen(ByVal color As Autodesk.AutoCAD.Interop.Common.AcadAcCmColor) As Integer
        Return ToRGB(color)(1)
    End Function

    Public Function AcadColorToBlue(ByVal color As Autodesk.AutoCAD.Interop.Common.AcadAcCmColor) As Integer
        Return ToRGB(color)(2)
    End Function

    Private Function ToRGB(ByVal color As Autodesk.AutoCAD.Interop.Common.AcadAcCmColor) As Integer()
        If color.ColorMethod <> Autodesk.AutoCAD.Interop.Common.AcColorMethod.acColorMethodByACI Then
            Return New Integer() {color.Red, color.Green, color.Blue}
        End If
        Dim index As Integer = color.ColorIndex
        Select Case index
            Case 1 To 9
                Dim named As Integer()() = {New Integer() {255, 0, 0}, New Integer() {255, 255, 0}, New Integer() {0, 255, 0},
                                            New Integer() {0, 255, 255}, New Integer() {0, 0, 255}, New Integer() {255, 0, 255},
                                            New Integer() {255, 255, 255}, New Integer() {128, 128, 128}, New Integer() {192, 192, 192}}
                Return named(index - 1)
            Case 250 To 255
                Dim grey As Integer = {51, 91, 132, 173, 214, 255}(index - 250)
                Return New Integer() {grey, grey, grey}
            Case 10 To 249
                Dim value As Double = {255, 204, 153, 127, 76}((index Mod 10) \ 2)
                Dim saturation As Double = If(index Mod 2 = 0, 1.0, 0.5)
                Return FromHsv((index \ 10 - 1) * 15, saturation, value)
        End Select
        Return New Integer() {0, 0, 0}
    End Function

    Private Function FromHsv(ByVal hue As Double, ByVal saturation As Double, ByVal value As Double) As Integer()
        Dim sector As Integer = CInt(Math.Floor(hue / 60)) Mod 6
        Dim f As Double = hue / 60 - Math.Floor(hue / 60)
        Dim p As Integer = CInt(Math.Floor(value * (1 - saturation)))
        Dim q As Integer = CInt(Math.Floor(value * (1 - saturation * f)))
        Dim t As Integer = CInt(Math.Floor(value * (1 - saturation * (1 - f))))
        Dim v As Integer = CInt(value)
        Select Case sector
            Case 0 : Return New Integer() {v, t, p}
            Case 1 : Return New Integer() {q, v, p}
            Case 2 : Return New Integer() {p, v, t}
            Case 3 : Return New Integer() {p, q, v}
            Case 4 : Return New Integer() {t, p, v}
            Case Else : Return New Integer() {v, p, q}
        End Select
    End Function

End Class

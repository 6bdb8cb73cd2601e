Imports System.Windows.Forms

''' <summary>
''' Inherits AxHost only to call its protected shared font and picture conversion helpers.
''' </summary>
Public Class AxConverter
    Inherits System.Windows.Forms.AxHost
    Sub New()
        MyBase.New(String.Empty)

    End Sub
    Public Shared Function GetFontFormIFont(ByVal font As Object) As System.Drawing.Font
        ' A font that is already a .NET font comes back as it is; Mono's AxHost converts no OLE font.
        If TypeOf font Is System.Drawing.Font Then Return CType(font, System.Drawing.Font)
        Return AxHost.GetFontFromIFont(font)
    End Function
    Public Shared Function GetPictureFromIPicture(ByVal picture As Object) As System.Drawing.Image
        ' A picture that is already a .NET image comes back as a copy, a new image as AxHost gives.
        If TypeOf picture Is System.Drawing.Image Then Return CType(CType(picture, System.Drawing.Image).Clone(), System.Drawing.Image)
        Return AxHost.GetPictureFromIPicture(picture)
    End Function
End Class

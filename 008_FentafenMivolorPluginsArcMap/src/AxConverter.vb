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
        Return AxHost.GetFontFromIFont(font)
    End Function
    Public Shared Function GetPictureFromIPicture(ByVal picture As Object) As System.Drawing.Image
        Return AxHost.GetPictureFromIPicture(picture)
    End Function
End Class

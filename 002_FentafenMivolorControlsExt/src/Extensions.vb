' Stateless helpers for map layers and frames, license type codes, pipe-separated string lists,
' loose path comparison and the application cache folder. Each helper stands alone, handles
' Nothing inputs explicitly where it can receive them, and keeps nothing between calls.
Imports System.Text.RegularExpressions

Public Module Extensions
    ''' <summary>
    ''' Walks the layers by index and returns the first whose name equals layerName, or Nothing when
    ''' none does.
    ''' </summary>
    Public Function FindLayerByName(ByVal map As Global.Mivolor.Controls.Map, ByVal layerName As String) As Global.Mivolor.Controls.Layer
        Dim layerCount As Integer = map.GetLayerCount()
        For i As Integer = 0 To layerCount - 1
            If map.GetLayer(i).LayerName = layerName Then
                Return map.GetLayer(i)
            End If
        Next
        Return Nothing
    End Function

    Public Sub PerformAction(ByVal activeviewframes As MapFrame(), _
                             ByVal frameAction As Action(Of MapFrame))
        ' A Nothing array does nothing; otherwise the frames are visited in array order.
        If activeviewframes IsNot Nothing Then
            For i As Integer = 0 To activeviewframes.Length - 1
                frameAction(activeviewframes(i))
            Next
        End If
    End Sub

    Public Function ToLicenseType(ByVal licenseTypeString As String) As Fentafen.Mivolor.Licensing.LicenseType
        ' Only the exact one-letter codes D and A are known; any other value, including lower
        ' case, throws NotSupportedException.
        Select Case licenseTypeString
            Case "D" : Return Fentafen.Mivolor.Licensing.LicenseType.DOMAIN
            Case "A" : Return Fentafen.Mivolor.Licensing.LicenseType.APP_CODE
        End Select

        Throw New NotSupportedException(licenseTypeString)
    End Function

    ''' <summary>
    ''' Matches to array where contents are regardless of order
    ''' http://www.dotnetperls.com/sequenceequal
    ''' 
    ''' </summary>
    ''' <param name="array1"></param>
    ''' <param name="array2"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ArrayEqualTo(ByVal array1 As List(Of String), ByVal array2 As List(Of String)) As Boolean
        Dim bResult As Boolean = False

        ' A Nothing list equals only another Nothing list, never an empty one.
        If (array1 Is Nothing) And (array2 Is Nothing) Then
            bResult = True
        ElseIf (array1 IsNot Nothing) And (array2 IsNot Nothing) Then
            ' Sorting both lists before comparing makes order irrelevant while duplicates still
            ' count; for example, a,a,b against a,b,b gives False.
            bResult = array1.OrderBy(Function(value) value).SequenceEqual(array2.OrderBy(Function(value) value))
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' http://www.dotnetperls.com/regex-null-empty
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PipeSplit(ByVal value As String) As List(Of String)
        ' Nothing gives an empty list. Otherwise every pipe makes a split, so a||b gives a, an
        ' empty item and b, and PipeJoin rebuilds the same string.
        If value Is Nothing Then Return New List(Of String)
        Return value.Split(New Char() {"|"c}).ToList()
    End Function

    Public Function PipeJoin(ByVal array As List(Of String)) As String
        If array Is Nothing Then Return String.Empty
        Return String.Join("|", array.ToArray())
    End Function

    Public Function PathEquals(ByVal str1 As String, ByVal str2 As String) As Boolean
        If (str1 Is Nothing) And (str2 Is Nothing) Then Return True
        ' Case and surrounding spaces are ignored, so " C:\Data " equals "c:\data"; separators and
        ' relative parts are not normalised, and a single Nothing argument gives False.
        Return (str1 IsNot Nothing) And (str2 IsNot Nothing) AndAlso str1.Trim.ToLower.Equals(str2.Trim.ToLower)
    End Function

    Public Function GetFullCacheFolder() As String
        Dim strAppDir As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        ' The cache folder sits under the current user's roaming application data folder.
        Dim strFentafenCacheDir As String = IO.Path.Combine(strAppDir, "FentafenMIVOLOR2D\cache")

        Return strFentafenCacheDir
    End Function

    Public Sub DeleteCache()
        Dim strCacheDir As String = GetFullCacheFolder()
        If IO.Directory.Exists(strCacheDir) Then
            ' Deletes the cache recursively, including every file and subfolder.
            IO.Directory.Delete(GetFullCacheFolder, True)
        End If
    End Sub
End Module

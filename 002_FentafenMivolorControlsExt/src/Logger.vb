' Writes timestamped text lines to a log file in the user's roaming application data folder and
' can open that file for viewing. Every entry path, whether from an exception, a level name, an
' enum level or a map event, ends in the string overload of WriteEntry. That overload asks
' GetFilename for the path each time and swallows its own failures, so logging never throws to its
' caller. Only WriteEntries checks the user's LogLevel setting before writing.
Imports System.Environment
Imports System.IO

Imports Mivolor.Controls

''' <summary>
''' Appends one line per entry to log.txt in the roaming "FentafenMIVOLOR Plugins" folder.
''' </summary>
Public Class Logger
    Public Enum LogLevels
        None = 0
        Critical = 4
        Warning = 3
        [Regular] = 2
        Trivial = 1
        Information = 5
    End Enum

    ''' <summary>
    ''' Shared and writable, so changing it redirects every later write and OpenFile to another file
    ''' in the same folder.
    ''' </summary>
    Public Shared LogName As String = "log.txt"

    Sub New()

    End Sub

    Public Shared Sub WriteException(ByVal ex As Exception)
        WriteEntry(ex.ToString, "Error")
    End Sub
    ''' <summary>
    ''' The enum name becomes the level text, so LogLevels.Warning is written with the tag WARN.
    ''' </summary>
    Public Shared Sub WriteEntry(ByVal entry As String, ByVal loglevel As LogLevels)
        WriteEntry(entry, loglevel.ToString)
    End Sub

    Public Shared Sub WriteEntry(ByVal entry As String, ByVal level As String)
        Dim oSWriter As StreamWriter = Nothing
        Dim ofstream As FileStream = Nothing

        Try

            Dim filename As String = GetFilename()

            ' GetFilename returns an empty string when the folder cannot be resolved or created,
            ' and the entry is then dropped.
            If filename = String.Empty Then Exit Sub

            If File.Exists(filename) Then

                ofstream = New FileStream(filename, FileMode.Append)

            Else

                ofstream = New FileStream(filename, FileMode.CreateNew)

            End If


            oSWriter = New StreamWriter(ofstream)

            ' Each line holds the timestamp, the level's first four letters upper-cased in angle
            ' brackets, then the entry, e.g. "Warning" gives <WARN>. A level shorter than four
            ' characters throws here, and the bare Catch drops the entry.
            oSWriter.WriteLine(String.Format("{0} <{1}> : {2}", DateTime.Now.ToString("u"), level.ToUpper.Substring(0, 4), entry))

            oSWriter.Flush()

            oSWriter.Close()

        Catch
            If oSWriter IsNot Nothing Then oSWriter.Close()
        End Try

    End Sub

    Public Shared Sub WriteEntries(ByVal entries() As String, ByVal level As String)

        ' This is the only check of the user's log level, and it only tells whether the setting
        ' equals "None".
        If UserSettings.LogLevel = LogLevels.None.ToString Then Exit Sub

        For Each entry As String In entries

            WriteEntry(entry, level)

        Next

    End Sub

    Public Shared Function GetFilename() As String

        Try
            Dim roaming As String = Environment.GetFolderPath(SpecialFolder.ApplicationData)

            Dim pluginsPath As String = Path.Combine(roaming, "FentafenMIVOLOR Plugins")

            ' The folder is created on demand, so callers get a usable path after the first call.
            If Not Directory.Exists(pluginsPath) Then Directory.CreateDirectory(pluginsPath)

            Return Path.Combine(pluginsPath, LogName)

        Catch ex As Exception
            Return String.Empty
        End Try

    End Function

    Public Shared Sub NotifyEvent(ByVal mapInstance As Integer, ByVal eventType As EventType, ByVal [message] As String)
        ' Entries are prefixed with the map instance, so instance 3 with message "ready" logs
        ' "BMAP<3> ready".
        WriteEntry(String.Format("BMAP<{0}> {1}", mapInstance, [message]), ToLogLevel(eventType))
    End Sub

    Public Shared Function ToLogLevel(ByVal eventType As EventType) As String
        Select Case eventType
            Case EventType.EVENT_TYPE_TRACE_DEBUG
                ' Debug traces are tagged TEST; any unlisted event type is logged as an error.
                Return "Test"
            Case EventType.EVENT_TYPE_TRACE_ERROR
                Return "Error"
            Case EventType.EVENT_TYPE_TRACE_INFO
                Return "Information"
            Case EventType.EVENT_TYPE_TRACE_WARN
                Return "Warning"
            Case Else
                Return "Error"
        End Select
    End Function

    Public Shared Sub OpenFile()

        Try
            Dim filename As String = GetFilename()

            If filename = String.Empty Then Exit Sub

            If Not File.Exists(filename) Then Exit Sub

            ' Opens the log with whatever program the system associates with its file type; errors
            ' are shown in a message box rather than thrown.
            Process.Start(filename)

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub

End Class

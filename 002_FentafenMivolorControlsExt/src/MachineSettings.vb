' Reads and writes string values under one fixed key in the local machine registry. Both methods
' swallow every exception: reads fall back to an empty string, and writes fail silently.
Imports Microsoft.Win32

''' <summary>
''' Stores string settings under HKLM\Software\Fentafen\Mivolor 2.0.
''' </summary>
Friend Class MachineSettings

    Public Shared ProductName As String = "FentafenMIVOLOR"

    Public Shared ProductVersion As String = "4.0.0"

    Public Shared Function ReadSetting(ByVal keyname As String) As String

        Try
            Dim regKey As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Fentafen\Mivolor 2.0", False)
            If regKey IsNot Nothing Then
                ' A missing key or value gives an empty string, so callers cannot tell an absent
                ' setting from an empty one.
                Dim value As String = regKey.GetValue(keyname, String.Empty).ToString
                regKey.Close()
                Return value
            End If
        Catch
            'Do not throw an exception but just return an empty string
        End Try

        Return String.Empty

    End Function

    Public Shared Sub SaveSetting(ByVal keyname As String, ByVal val As String)

        Try
            ' Opened writable and created if missing; writing under HKLM usually needs
            ' administrator rights, and a refusal is ignored by the Catch below.
            Dim regKey As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Fentafen\Mivolor 2.0", True)
            If regKey Is Nothing Then
                regKey = Registry.LocalMachine.CreateSubKey("Software\Fentafen\Mivolor 2.0")
            End If
            regKey.SetValue(keyname, val)
            regKey.Close()
        Catch
            'Do not throw an exception
        End Try
    End Sub

End Class

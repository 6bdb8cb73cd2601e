''' <summary>
''' What the tests do on the viewer's side: save a setting as the settings dialog does, and raise
''' one of the viewer's events as the viewer does when the user measures or picks.
''' </summary>
Module Viewer

    Public Sub Setting(ByVal name As String, ByVal value As Object)
        Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\FentafenMIVOLOR\Plugins")
            key.SetValue(name, CStr(value))
        End Using
    End Sub

    Public Sub Raise(ByVal viewer As MultiMapFrame, ByVal name As String, ByVal ParamArray args() As Object)
        Dim handlers As [Delegate] = CType(GetType(MultiMapFrame).GetField(name & "Event", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(viewer), [Delegate])
        handlers.DynamicInvoke(args)
    End Sub

End Module

' Stand-in for ArcGIS Desktop's add-in framework (ESRI.ArcGIS.Desktop.AddIns): the base classes of
' an add-in's startup object, buttons, tools and dockable windows. The Host* methods are what
' ArcMap does when it loads the add-in, the user clicks a button, or uses a tool on the map.

Namespace ESRI.ArcGIS.Desktop.AddIns

    <AttributeUsage(AttributeTargets.Class)>
    Public Class StartupObjectAttribute
        Inherits Attribute
    End Class

    Public MustInherit Class AddInEntryPoint

        Protected Overridable Function Initialize(ByVal hook As Object) As Boolean
            Return True
        End Function

        Protected Overridable Sub Shutdown()
        End Sub

        ''' <summary>
        ''' ArcMap loading the add-in: the hook is the application.
        ''' </summary>
        Public Function HostInitialize(ByVal hook As Object) As Boolean
            Return Initialize(hook)
        End Function

        Public Sub HostShutdown()
            Shutdown()
        End Sub
    End Class

    Public MustInherit Class Button
        Public Property Enabled As Boolean = True

        Protected Overridable Sub OnClick()
        End Sub

        Protected Overridable Sub OnUpdate()
        End Sub

        Public Sub HostClick()
            OnClick()
        End Sub

        Public Sub HostUpdate()
            OnUpdate()
        End Sub
    End Class

    Public MustInherit Class Tool
        Public Property Enabled As Boolean = True
        Public Property Cursor As Cursor

        ''' <summary>
        ''' The mouse event a tool receives; X and Y are pixels of the map display.
        ''' </summary>
        Public Class MouseEventArgs
            Inherits System.Windows.Forms.MouseEventArgs

            Public Sub New(ByVal button As MouseButtons, ByVal x As Integer, ByVal y As Integer)
                MyBase.New(button, 1, x, y, 0)
            End Sub
        End Class

        Protected Overridable Sub OnUpdate()
        End Sub

        Protected Overridable Sub OnActivate()
        End Sub

        Protected Overridable Sub OnMouseUp(ByVal arg As MouseEventArgs)
        End Sub

        Public Sub HostUpdate()
            OnUpdate()
        End Sub

        Public Sub HostActivate()
            OnActivate()
        End Sub

        ''' <summary>
        ''' The left button released at pixel (x, y) of the map display.
        ''' </summary>
        Public Sub HostMouseUp(ByVal x As Integer, ByVal y As Integer)
            OnMouseUp(New MouseEventArgs(MouseButtons.Left, x, y))
        End Sub
    End Class

    Public MustInherit Class DockableWindow
        Implements IDisposable

        Public Property Hook As Object

        ''' <summary>
        ''' Returns the handle of the window's control.
        ''' </summary>
        Protected Overridable Function OnCreateChild() As IntPtr
            Return IntPtr.Zero
        End Function

        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
        End Sub

        Friend Function CreateChild(ByVal hook As Object) As IntPtr
            Me.Hook = hook
            Return OnCreateChild()
        End Function
    End Class

End Namespace

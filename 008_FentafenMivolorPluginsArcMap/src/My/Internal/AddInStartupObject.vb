' Add-in entry point that collects the host hook objects. The first instance to initialise becomes
' the shared manager and keeps the hook list. Later instances add their hook to that list if it is
' missing, then return False. GetHook hands out the first hook of the requested type, and
' My.ArcMap uses it to reach the application. Shutdown clears the shared state.
Imports ESRI.ArcGIS.Desktop.AddIns
Imports System.Collections.Generic
Imports System.ComponentModel

Namespace My.Internal

<ESRI.ArcGIS.Desktop.AddIns.StartupObjectAttribute(), _
DebuggerNonUserCodeAttribute()> _
Public Class AddInStartupObject
    Inherits ESRI.ArcGIS.Desktop.AddIns.AddInEntryPoint

    Private m_addinHooks As List(Of Object)
    Private Shared _sAddInHostManager As AddInStartupObject

    <EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Protected Overrides Function Initialize(ByVal hook As Object) As Boolean

        ' The first call makes this instance the shared manager for the lifetime of the add-in.
        If (_sAddInHostManager Is Nothing) Then
            _sAddInHostManager = Me
            m_addinHooks = New List(Of Object)
            m_addinHooks.Add(hook)

            Return True
        Else
            'check whether the hook (host) of the existing instance matches the hook (host) of the new instance
            'if not, then we will add it; if it does, then we will not add it
            If (Not _sAddInHostManager.m_addinHooks.Contains(hook)) Then
                _sAddInHostManager.m_addinHooks.Add(hook)
            End If

            Return False
        End If

    End Function

    <EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Protected Overrides Sub Shutdown()
        ' After shutdown, GetHook returns Nothing until a new Initialize call runs.
        _sAddInHostManager = Nothing
        m_addinHooks = Nothing
    End Sub

    <EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Friend Shared Overloads Function GetHook(Of T As Class)() As T
        If (Not _sAddInHostManager Is Nothing) Then
            For Each current As Object In _sAddInHostManager.m_addinHooks
                ' Hooks are checked in the order they were added, so the earliest hook that
                ' matches type T wins.
                If (TypeOf current Is T) Then
                    Return CType(current, T)
                End If
            Next
        End If

        Return Nothing
    End Function

    Public Shared Function GetThis() As AddInStartupObject
        Return _sAddInHostManager
    End Function

End Class

End Namespace

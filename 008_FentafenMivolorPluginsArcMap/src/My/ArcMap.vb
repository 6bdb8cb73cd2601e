' Gives lazy access to the ArcMap application and the interfaces cast from it. Application takes
' the IMxApplication hook from AddInStartupObject and caches it in s_app. Every other property
' casts from it, so each one returns Nothing while no hook is available.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI ' For IMxDocument & IMxApplication


Namespace My
Module ArcMap

    Private s_app As IApplication
    Private s_docEvent As IDocumentEvents_Event

    Public ReadOnly Property Application() As IApplication
        Get
            ' Only a non-Nothing result is cached, so a read before the hook is registered tries
            ' again next time.
            If (s_app Is Nothing) Then
                s_app = TryCast(My.Internal.AddInStartupObject.GetHook(Of IMxApplication)(), IApplication)
            End If
            Return s_app
        End Get
    End Property

    Public ReadOnly Property Document() As IMxDocument
        Get
            Return If(Application Is Nothing, Nothing, TryCast(Application.Document, IMxDocument))
        End Get
    End Property

    Public ReadOnly Property ThisApplication() As IMxApplication
        Get
            Return TryCast(Application, IMxApplication)
        End Get
    End Property

    Public ReadOnly Property DockableWindowManager() As IDockableWindowManager
        Get
            Return TryCast(Application, IDockableWindowManager)
        End Get
    End Property

    Public ReadOnly Property Events() As IDocumentEvents_Event
        Get
            ' The value is re-read on each access and overwrites s_docEvent.
            s_docEvent = TryCast(Document, IDocumentEvents_Event)
            Return s_docEvent
        End Get
    End Property

End Module
End Namespace

' Stand-in for ArcMap's application framework (ESRI.ArcGIS.Framework, ArcMapUI, esriSystem, Editor):
' the ArcMap application with its status bar, its editor extension and the add-ins' dockable
' windows (created by ID as ArcMap does at start-up, each shown in a window of its own), the
' document with its new/open events, UIDs, and the editor's edit session and operations.

Namespace ESRI.ArcGIS.esriSystem

    Public Class UID
        Public Property Value As Object
    End Class

    Public Class UIDClass
        Inherits UID
    End Class

End Namespace

Namespace ESRI.ArcGIS.Framework

    Public Interface IDocument
    End Interface

    Public Interface IExtension
    End Interface

    Public Interface IStatusBar
        Property Message(ByVal pane As Integer) As String
    End Interface

    Public Interface IApplication
        ReadOnly Property Document As IDocument
        ReadOnly Property StatusBar As IStatusBar
        Function FindExtensionByCLSID(ByVal extensionCLSID As esriSystem.UID) As IExtension
    End Interface

    Public Interface IDockableWindow
        Sub Show(ByVal Show As Boolean)
        Function IsVisible() As Boolean
    End Interface

    Public Interface IDockableWindowManager
        Function GetDockableWindow(ByVal dockWindowID As esriSystem.UID) As IDockableWindow
    End Interface

    ''' <summary>
    ''' Each message shown in a pane is also kept in History.
    ''' </summary>
    Public Class StatusBar
        Implements IStatusBar

        Private ReadOnly _panes As New Dictionary(Of Integer, String)
        Public ReadOnly Property History As New List(Of String)

        Public Property Message(ByVal pane As Integer) As String Implements IStatusBar.Message
            Get
                Return If(_panes.ContainsKey(pane), _panes(pane), "")
            End Get
            Set(ByVal value As String)
                _panes(pane) = value
                History.Add(value)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' An add-in's dockable window: its control shown in a window of its own, hidden at first.
    ''' </summary>
    Friend Class DockableWindowFrame
        Implements IDockableWindow

        Private ReadOnly _form As New Form()
        Private _visible As Boolean

        Friend Sub New(ByVal window As Desktop.AddIns.DockableWindow, ByVal hook As Object, ByVal caption As String)
            Me.Window = window
            _form.Text = caption
            _form.Size = New System.Drawing.Size(600, 500)
            Dim child As Control = Control.FromHandle(window.CreateChild(hook))
            If child IsNot Nothing Then
                child.Dock = DockStyle.Fill
                _form.Controls.Add(child)
            End If
            ' Closing a dockable window only hides it.
            AddHandler _form.FormClosing, Sub(sender As Object, e As FormClosingEventArgs)
                                              If e.CloseReason <> CloseReason.UserClosing Then Exit Sub
                                              e.Cancel = True
                                              Show(False)
                                          End Sub
        End Sub

        Friend ReadOnly Window As Desktop.AddIns.DockableWindow

        Public Sub Show(ByVal Show As Boolean) Implements IDockableWindow.Show
            _visible = Show
            _form.Visible = Show
        End Sub

        Public Function IsVisible() As Boolean Implements IDockableWindow.IsVisible
            Return _visible
        End Function
    End Class

End Namespace

Namespace ESRI.ArcGIS.ArcMapUI

    Public Interface IMxApplication
    End Interface

    Public Interface IMxDocument
        ReadOnly Property FocusMap As IMap
    End Interface

    Public Interface IDocumentEvents_Event
        Event NewDocument()
        Event OpenDocument()
    End Interface

    ''' <summary>
    ''' The ArcMap document. StartNew and Open give it another map and raise NewDocument or
    ''' OpenDocument, as ArcMap does after File, New and File, Open.
    ''' </summary>
    Public Class MxDocument
        Implements Framework.IDocument, IMxDocument, IDocumentEvents_Event

        Public Event NewDocument() Implements IDocumentEvents_Event.NewDocument
        Public Event OpenDocument() Implements IDocumentEvents_Event.OpenDocument

        Private _map As Map

        Public Sub New(ByVal map As Map)
            _map = map
        End Sub

        Public ReadOnly Property FocusMap As IMap Implements IMxDocument.FocusMap
            Get
                Return _map
            End Get
        End Property

        Public Sub StartNew(ByVal map As Map)
            _map = map
            RaiseEvent NewDocument()
        End Sub

        Public Sub Open(ByVal map As Map)
            _map = map
            RaiseEvent OpenDocument()
        End Sub
    End Class

    ''' <summary>
    ''' ArcMap: its document, status bar and extensions (the editor under "esriEditor.Editor"), and
    ''' the dockable windows of the add-ins.
    ''' </summary>
    Public Class MxApplication
        Implements Framework.IApplication, IMxApplication, Framework.IDockableWindowManager

        Private ReadOnly _extensions As New Dictionary(Of String, Framework.IExtension)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _windows As New Dictionary(Of String, Framework.DockableWindowFrame)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _statusBar As New Framework.StatusBar()
        Private ReadOnly _document As MxDocument

        Public Sub New(ByVal map As Map)
            _document = New MxDocument(map)
            _extensions("esriEditor.Editor") = New Editor.Editor()
        End Sub

        Public ReadOnly Property Document As Framework.IDocument Implements Framework.IApplication.Document
            Get
                Return _document
            End Get
        End Property

        Public ReadOnly Property StatusBar As Framework.IStatusBar Implements Framework.IApplication.StatusBar
            Get
                Return _statusBar
            End Get
        End Property

        Public Function FindExtensionByCLSID(ByVal extensionCLSID As esriSystem.UID) As Framework.IExtension Implements Framework.IApplication.FindExtensionByCLSID
            Dim key As String = CStr(extensionCLSID.Value)
            Return If(_extensions.ContainsKey(key), _extensions(key), Nothing)
        End Function

        ''' <summary>
        ''' What ArcMap does at start-up for each dockable window an add-in declares: creates the
        ''' add-in's class, hands it this application as its hook and hosts its control.
        ''' </summary>
        Public Sub RegisterDockableWindow(ByVal id As String, ByVal type As Type)
            Dim window As Desktop.AddIns.DockableWindow = CType(Activator.CreateInstance(type), Desktop.AddIns.DockableWindow)
            _windows(id) = New Framework.DockableWindowFrame(window, Me, id)
        End Sub

        ''' <summary>
        ''' Nothing for an ID that no add-in declared.
        ''' </summary>
        Public Function GetDockableWindow(ByVal dockWindowID As esriSystem.UID) As Framework.IDockableWindow Implements Framework.IDockableWindowManager.GetDockableWindow
            Dim key As String = CStr(dockWindowID.Value)
            Return If(_windows.ContainsKey(key), _windows(key), Nothing)
        End Function
    End Class

End Namespace

Namespace ESRI.ArcGIS.Editor

    Public Enum esriEditState
        esriStateNotEditing = 0
        esriStateEditing = 1
    End Enum

    Public Interface IEditor
        ReadOnly Property EditState As esriEditState
        Sub StartEditing(ByVal workspace As IWorkspace)
        Sub StartOperation()
        Sub StopOperation(ByVal menuText As String)
        Sub AbortOperation()
        Sub StopEditing(ByVal saveChanges As Boolean)
    End Interface

    ''' <summary>
    ''' The editor extension: one edit session on one workspace, with operations inside it. Each
    ''' call is written to the workspace's edit log; a call out of order raises an error.
    ''' </summary>
    Public Class Editor
        Implements IEditor, Framework.IExtension

        Private _workspace As Workspace
        Private _inOperation As Boolean

        Public ReadOnly Property EditState As esriEditState Implements IEditor.EditState
            Get
                Return If(_workspace Is Nothing, esriEditState.esriStateNotEditing, esriEditState.esriStateEditing)
            End Get
        End Property

        Public Sub StartEditing(ByVal workspace As IWorkspace) Implements IEditor.StartEditing
            If _workspace IsNot Nothing Then Throw New COMException("An edit session is already open.")
            _workspace = CType(workspace, Workspace)
            _workspace.EditLog.Add("StartEditing")
        End Sub

        Public Sub StartOperation() Implements IEditor.StartOperation
            If _workspace Is Nothing OrElse _inOperation Then Throw New COMException("No edit session, or an operation is already open.")
            _inOperation = True
            _workspace.EditLog.Add("StartOperation")
        End Sub

        Public Sub StopOperation(ByVal menuText As String) Implements IEditor.StopOperation
            If Not _inOperation Then Throw New COMException("No operation is open.")
            _inOperation = False
            _workspace.EditLog.Add("StopOperation " & menuText)
        End Sub

        Public Sub AbortOperation() Implements IEditor.AbortOperation
            If Not _inOperation Then Throw New COMException("No operation is open.")
            _inOperation = False
            _workspace.EditLog.Add("AbortOperation")
        End Sub

        Public Sub StopEditing(ByVal saveChanges As Boolean) Implements IEditor.StopEditing
            If _workspace Is Nothing OrElse _inOperation Then Throw New COMException("No edit session, or an operation is still open.")
            _workspace.EditLog.Add("StopEditing " & saveChanges)
            _workspace = Nothing
        End Sub
    End Class

End Namespace

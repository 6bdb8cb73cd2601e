' Stand-in for AutoCAD's managed API (AcMgd, AcCoreMgd, AcDbMgd): the document manager with its
' events (ApplicationServices.Application in AutoCAD 2012, ApplicationServices.Core.Application in
' 2014, both over the one session), the editor's messages and selection, ObjectId and the runtime
' exception. The editor's selections are answered from a queue that the host fills.

Namespace Autodesk.AutoCAD.ApplicationServices

    Public NotInheritable Class Application
        Public Shared ReadOnly Property DocumentManager As DocumentCollection
            Get
                Return AcadSession.Manager
            End Get
        End Property
    End Class

    Public Class DocumentCollectionEventArgs
        Inherits EventArgs

        Public Sub New(ByVal document As Document)
            Me.Document = document
        End Sub

        Public ReadOnly Property Document As Document
    End Class

    Public Class DocumentDestroyedEventArgs
        Inherits EventArgs

        Public Sub New(ByVal fileName As String)
            Me.FileName = fileName
        End Sub

        Public ReadOnly Property FileName As String
    End Class

    ''' <summary>
    ''' The open drawings as the managed API sees them.
    ''' </summary>
    Public Class DocumentCollection
        Public Event DocumentActivated(ByVal sender As Object, ByVal e As DocumentCollectionEventArgs)
        Public Event DocumentDestroyed(ByVal sender As Object, ByVal e As DocumentDestroyedEventArgs)

        ''' <summary>
        ''' Nothing when no drawing is open.
        ''' </summary>
        Public ReadOnly Property MdiActiveDocument As Document
            Get
                Return If(AcadSession.Documents.Active Is Nothing, Nothing, AcadSession.Documents.Active.Managed)
            End Get
        End Property

        Friend Sub OnActivated(ByVal doc As AcadDocument)
            RaiseEvent DocumentActivated(Me, New DocumentCollectionEventArgs(doc.Managed))
        End Sub

        Friend Sub OnDestroyed(ByVal doc As AcadDocument)
            RaiseEvent DocumentDestroyed(Me, New DocumentDestroyedEventArgs(doc.Name))
        End Sub
    End Class

    Public Class Document
        Friend Sub New(ByVal acadDocument As AcadDocument)
            Me.AcadDocument = acadDocument
            Editor = New EditorInput.Editor()
        End Sub

        Public ReadOnly Property AcadDocument As Object
        Public ReadOnly Property Editor As EditorInput.Editor
    End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices.Core

    Public NotInheritable Class Application
        Public Shared ReadOnly Property DocumentManager As DocumentCollection
            Get
                Return AcadSession.Manager
            End Get
        End Property
    End Class

End Namespace

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>
    ''' Identifies a drawing object; OldId is the ObjectID that the ActiveX objects report.
    ''' </summary>
    Public Structure ObjectId
        Public Sub New(ByVal oldId As Long)
            Me.OldId = oldId
        End Sub

        Public ReadOnly Property OldId As Long
    End Structure

End Namespace

Namespace Autodesk.AutoCAD.Runtime

    Public Class Exception
        Inherits System.Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.EditorInput

    Public Enum PromptStatus
        Cancel = -5002
        OK = 5100
    End Enum

    Public Class PromptSelectionOptions
        Public Property SingleOnly As Boolean
        Public Property SinglePickInSpace As Boolean
        Public Property MessageForAdding As String = ""
    End Class

    Public Class SelectionSet
        Private ReadOnly _ids As DatabaseServices.ObjectId()

        Friend Sub New(ByVal ids As DatabaseServices.ObjectId())
            _ids = ids
        End Sub

        Public Function GetObjectIds() As DatabaseServices.ObjectId()
            Return CType(_ids.Clone(), DatabaseServices.ObjectId())
        End Function
    End Class

    Public Class PromptSelectionResult
        Friend Sub New(ByVal status As PromptStatus, ByVal value As SelectionSet)
            Me.Status = status
            Me.Value = value
        End Sub

        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property Value As SelectionSet
    End Class

    ''' <summary>
    ''' The command line: messages written to it are kept in Messages, and each selection the user
    ''' makes is taken from Selections.
    ''' </summary>
    Public Class Editor
        Public ReadOnly Property Messages As New List(Of String)
        Public ReadOnly Property Selections As New Queue(Of DatabaseServices.ObjectId())

        Public Sub WriteMessage(ByVal message As String)
            Messages.Add(message)
        End Sub

        ''' <summary>
        ''' Prompts with MessageForAdding; with no selection left the user has cancelled.
        ''' </summary>
        Public Function GetSelection(ByVal options As PromptSelectionOptions) As PromptSelectionResult
            Messages.Add(options.MessageForAdding)
            If Selections.Count = 0 Then Return New PromptSelectionResult(PromptStatus.Cancel, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(Selections.Dequeue()))
        End Function
    End Class

End Namespace

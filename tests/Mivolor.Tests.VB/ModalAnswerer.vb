''' <summary>
''' Answers the modal dialogs that a tested path opens, as tests/Mivolor.Tests/ModalAnswerer.cs does:
''' a WinForms timer, ticking inside the dialog's own message loop, finds the newest open form other
''' than those open at start and answers each form once. With an action, the action is posted to the
''' form, so that a dialog it opens in turn runs in a loop of its own; without one, the form is
''' closed with the given result. The captions it answered are kept for the test to read.
''' </summary>
Public NotInheritable Class ModalAnswerer
    Implements IDisposable

    Private ReadOnly _timer As New Timer With {.Interval = 100}
    Private ReadOnly _before As Form()
    Private ReadOnly _answered As New List(Of Form)
    Public ReadOnly Captions As New List(Of String)

    Public Sub New(ByVal result As DialogResult, Optional ByVal act As Action(Of Form) = Nothing)
        _before = Application.OpenForms.Cast(Of Form)().ToArray()
        AddHandler _timer.Tick,
            Sub(s, e)
                Dim open As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Visible AndAlso Not _before.Contains(f) AndAlso Not _answered.Contains(f))
                If open Is Nothing Then Return
                _answered.Add(open)
                Captions.Add(open.Text & "|" & String.Join("|", open.Controls.Cast(Of Control)().Select(Function(c) c.Text)))
                If act Is Nothing Then
                    open.DialogResult = result
                Else
                    open.BeginInvoke(act, open)
                End If
            End Sub
        _timer.Start()
    End Sub

    Public Sub New(ByVal act As Action(Of Form))
        Me.New(DialogResult.None, act)
    End Sub

    ''' <summary>
    ''' A named control of a form, at any depth.
    ''' </summary>
    Public Shared Function Find(Of T As Control)(ByVal form As Control, ByVal name As String) As T
        Return DirectCast(form.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>
    ''' A private member of a form that is no control (a component, a list).
    ''' </summary>
    Public Shared Function Member(Of T)(ByVal owner As Object, ByVal name As String) As T
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
        Dim p As Reflection.PropertyInfo = owner.GetType().GetProperty(name, flags)
        If p IsNot Nothing Then Return DirectCast(p.GetValue(owner, Nothing), T)
        Return DirectCast(owner.GetType().GetField(name, flags).GetValue(owner), T)
    End Function

    Public Shared Sub Click(ByVal form As Control, ByVal name As String)
        Find(Of Button)(form, name).PerformClick()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Stop()
        _timer.Dispose()
    End Sub
End Class

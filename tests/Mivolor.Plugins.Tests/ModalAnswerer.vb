''' <summary>
''' Answers the modal dialogs that a tested path opens: a WinForms timer, ticking inside the
''' dialog's own message loop, finds the newest visible form that was not open at start,
''' fills an input box's text box when the answer is text, and clicks the button of the given
''' result (closing the form with that result if it has none). The captions and
''' texts of the dialogs it answered are kept in Answered.
''' </summary>
Public NotInheritable Class ModalAnswerer
    Implements IDisposable

    Private ReadOnly _timer As New Timer With {.Interval = 100}
    Private ReadOnly _before As Form()
    Public ReadOnly Answered As New List(Of String)

    Public Sub New(ByVal ParamArray answers() As Object)
        _before = Application.OpenForms.Cast(Of Form)().ToArray()
        Dim queue As New Queue(Of Object)(answers)
        AddHandler _timer.Tick, Sub()
                                    Dim open As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Visible AndAlso Not _before.Contains(f))
                                    If open Is Nothing Then Exit Sub
                                    ' Mono's message box paints its text, which it keeps in this field.
                                    Dim message As Reflection.FieldInfo = open.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                    Dim texts As IEnumerable(Of String) = AllControls(open).Select(Function(c) c.Text)
                                    If message IsNot Nothing Then texts = texts.Concat({CStr(message.GetValue(open))})
                                    Answered.Add(open.Text & "|" & String.Join("|", texts))
                                    Dim answer As Object = If(queue.Count > 0, queue.Dequeue(), DialogResult.OK)
                                    If TypeOf answer Is String Then
                                        AllControls(open).OfType(Of TextBox)().First().Text = CStr(answer)
                                        answer = DialogResult.OK
                                    End If
                                    Dim result As DialogResult = CType(answer, DialogResult)
                                    Dim button As Button = AllControls(open).OfType(Of Button)().FirstOrDefault(Function(b) b.DialogResult = result OrElse b.Text.Replace("&", "") = result.ToString())
                                    If button IsNot Nothing Then
                                        button.PerformClick()
                                    Else
                                        open.DialogResult = result
                                        open.Close()
                                    End If
                                End Sub
        _timer.Start()
    End Sub

    Private Shared Function AllControls(ByVal parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Stop()
        _timer.Dispose()
    End Sub

End Class

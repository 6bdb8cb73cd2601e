''' <summary>
''' The log file of the viewer's events, in the user's roaming folder.
''' </summary>
Public Class LoggerTests

    <Theory>
    <InlineData(Global.Mivolor.Controls.EventType.EVENT_TYPE_TRACE_INFO, "INFO")>
    <InlineData(Global.Mivolor.Controls.EventType.EVENT_TYPE_TRACE_ERROR, "ERRO")>
    Public Sub LoggerAppendsAMapEventWithItsLevel(ByVal type As Global.Mivolor.Controls.EventType, ByVal level As String)
        Dim message As String = "ready " & Guid.NewGuid().ToString("N")
        Fentafen.Mivolor.Controls.Ext.Logger.NotifyEvent(2, type, message)
        Dim last As String = File.ReadAllLines(Fentafen.Mivolor.Controls.Ext.Logger.GetFilename()).Last()
        Assert.EndsWith("<" & level & "> : BMAP<2> " & message, last)
    End Sub

End Class

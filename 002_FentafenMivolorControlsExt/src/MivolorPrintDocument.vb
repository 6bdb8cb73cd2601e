Namespace Global.Fentafen.Mivolor.Controls

    ''' <summary>
    ''' The document that the viewer prints its views with; the owner handles its PrintPage.
    ''' </summary>
    Public Class MivolorPrintDocument
        Inherits System.Drawing.Printing.PrintDocument
    End Class

End Namespace

''' <summary>
''' The same document under the part's own namespace, where the viewer's designer creates it.
''' </summary>
Public Class MivolorPrintDocument
    Inherits Global.Fentafen.Mivolor.Controls.MivolorPrintDocument
End Class

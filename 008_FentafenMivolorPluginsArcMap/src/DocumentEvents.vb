Partial Public Class FentafenMIVOLORDockableWindow

    ''' <summary>
    ''' Follows the document: a new or opened document resets the viewer's bounds, graphics and
    ''' tables, and each refresh of the focus map can move the viewer. A new or opened document
    ''' brings another focus map, whose refreshes are followed from then on.
    ''' </summary>
    Private Sub SetUpDocumentEvent(ByVal doc As ESRI.ArcGIS.ArcMapUI.IMxDocument)
        _docEvents = CType(doc, ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event)
        AddHandler _docEvents.NewDocument, AddressOf OnNewDocument
        AddHandler _docEvents.OpenDocument, AddressOf OnOpenDocument
        AddHandler _docEvents.NewDocument, Sub() SetUpActiveViewEvents(doc)
        AddHandler _docEvents.OpenDocument, Sub() SetUpActiveViewEvents(doc)
        SetUpActiveViewEvents(doc)
    End Sub

    Private Sub SetUpActiveViewEvents(ByVal doc As ESRI.ArcGIS.ArcMapUI.IMxDocument)
        If _activeviewEvents IsNot Nothing Then RemoveHandler _activeviewEvents.ViewRefreshed, AddressOf OnViewRefreshed
        _activeviewEvents = CType(doc.FocusMap, ESRI.ArcGIS.Carto.IActiveViewEvents_Event)
        AddHandler _activeviewEvents.ViewRefreshed, AddressOf OnViewRefreshed
    End Sub

End Class

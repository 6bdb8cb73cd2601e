' Embeds a Mivolor map viewer in an AutoCAD dock panel and keeps the viewer and the active drawing
' in step in both directions. Viewer events refresh per-view extent rectangles held in two
' five-slot arrays and redraw marker layers in the drawing through the COM interop objects. When
' overlays are allowed, these events also copy the drawing's visible layers and their lines, light
' polylines and points into the viewer. Measurement events ask the user, then store the value as
' text, a dimension, an attribute block, an extruded solid or an Object Data record. ZOOM and PAN
' commands in the drawing recenter the viewer. Form_Load must run first, because it creates
' acadApp and the colour helper that the drawing helpers use through SetActiveDocument and the
' shared doc field.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.ApplicationServices
Imports System.Collections.Specialized
Imports Fentafen.Mivolor.Controls.Ext

Partial Public Class DockControl
    Inherits UserControl


    ''' <summary>
    ''' One slot per viewer view, view 1 in slot 0 through view 5 in slot 4. A slot left Nothing
    ''' means no visible-extent rectangle is drawn for that view.
    ''' </summary>
    Private VisibleExtents(4) As Bound
    ''' <summary>
    ''' Same layout as VisibleExtents, holding each active view's total extent corners, drawn on the
    ''' total-extent marker layer.
    ''' </summary>
    Private TotalExtents(4) As Bound

    ''' <summary>
    ''' Selected point from the viewer. Form_Load sets both coordinates to -999, and RefreshLayer
    ''' treats that value as "no point" and skips the marker.
    ''' </summary>
    Private selectedx As Double
    Private selectedy As Double
    Private table As String = ""
    Private selectionCount As Integer

    Private currentTextHeight As Double
    ''' <summary>
    ''' Obtained once in Form_Load through CreateObject. SetActiveDocument reads its document count
    ''' and active document.
    ''' </summary>
    Private acadApp As Autodesk.AutoCAD.Interop.AcadApplication
    ''' <summary>
    ''' Cached active drawing shared by all drawing helpers. DocumentActivated replaces it,
    ''' DocumentDestroyed and failures clear it, and SetActiveDocument only fills it while it is
    ''' Nothing.
    ''' </summary>
    Private doc As Autodesk.AutoCAD.Interop.AcadDocument

    ''' <summary>
    ''' Stays False until the viewer grants overlay permission. While False, no drawing layers or
    ''' features are copied into the viewer.
    ''' </summary>
    Private overlays As Boolean
    Private aColors As AcadColors

    ''' <summary>
    ''' Values are drawing layer names in drawing enumeration order; keys are fresh GUID strings.
    ''' InitLayerNames followed by GetLayerNames rebuilds it before each overlay reload.
    ''' </summary>
    Private layernames As OrderedDictionary

    ''' <summary>
    ''' Assigning a document here attaches the BeginDocClose and EndCommand handlers to it.
    ''' Assigning Nothing detaches them.
    ''' </summary>
    Public WithEvents DocEvents As Autodesk.AutoCAD.Interop.AcadDocument

    ''' <summary>
    ''' Builds the viewer, docks it to fill the control, then runs the startup initialisation, so
    ''' handlers and acadApp exist before viewer events arrive.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()

        MivolorViewer1 = New MultiMapFrame()
        ' Layout is suspended while the viewer is added, so it is sized only once, when layout
        ' resumes.
        Me.SuspendLayout()
        MivolorViewer1.Name = "MivolorViewer1"
        MivolorViewer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Controls.Add(MivolorViewer1)
        Me.ResumeLayout(False)

        ReLoadForm(False)

    End Sub

    Public Sub ReLoadForm(ByVal addEvents As Boolean)
        Call Form_Load()
    End Sub

    ''' <summary>
    ''' Asks for a point in the drawing and moves the viewer there through SearchImage. Errors whose
    ''' number equals the one tested below are dropped silently; all other errors are shown to the
    ''' user.
    ''' </summary>
    Public Sub CenterViewer()
        On Error GoTo err_

        SearchImage()
        Exit Sub
err_:
        If Err.Number <> -2147352567 Then
            MessageBox.Show("Exception: CenterViewer " & Err.Number & ", " & Err.Description & ", " & Err.Source, System.Windows.Forms.Application.ProductName)
        End If

    End Sub

    ''' <summary>
    ''' Fills the viewer's save-option list. Each entry is a comma-separated string: the method
    ''' first, then its sub-options. The four fixed entries must match the Tablename cases in
    ''' SaveMeasurement. Each Object Data table then adds its name followed by its field names. For
    ''' example, a table "Parcels" with fields Area and Owner becomes "Parcels,Area,Owner", and
    ''' choosing it routes to SaveAsDataObject.
    ''' </summary>
    Public Sub SetTableInfo()

        On Error GoTo err_


        MivolorViewer1.RemoveAllTableInfo()

        MivolorViewer1.AddTableInfo("<Save as text>,<Save as text>")
        MivolorViewer1.AddTableInfo("<Save as dimension>,Linear dimension,Angular dimension")
        MivolorViewer1.AddTableInfo("<Save as attribute>,Area,Distance,Bearing,Elevation,Height,X,Y")
        MivolorViewer1.AddTableInfo("<Save as extrusion (only for heights)>,<Save as extrusion (only for heights)>")

        Dim odtables As Autodesk.Gis.Map.ObjectData.Tables = Autodesk.Gis.Map.HostMapApplicationServices.Application.ActiveProject.ODTables
        Dim tablev As String
        Dim fdefs As Autodesk.Gis.Map.ObjectData.FieldDefinitions
        Dim table As Autodesk.Gis.Map.ObjectData.Table

        Dim tableName As String
        Dim fdef As Autodesk.Gis.Map.ObjectData.FieldDefinition
        Dim i As Integer
        Dim se As StringEnumerator
        se = odtables.GetTableNames().GetEnumerator
        ' The table name starts the entry, and each field definition is appended after a comma in
        ' definition order.
        While se.MoveNext
            tableName = se.Current
            table = odtables(tableName)
            tablev = tableName
            fdefs = table.FieldDefinitions
            For i = 0 To fdefs.Count - 1
                fdef = fdefs(i)
                tablev = tablev & "," & fdef.Name
            Next
            MivolorViewer1.AddTableInfo(tablev)
        End While

        Exit Sub

err_:
        ' Errors are re-raised with this method named as the source, so the caller's handler
        ' reports where the failure happened.
        If Err.Number <> 0 Then Err.Raise(Err.Number, "SetTableInfo", Err.Description)
    End Sub


#Region "Events from Javascript"
    ''' <summary>
    ''' All seven measurement handlers only forward to SaveMeasurement. They are event entry points
    ''' with no caller to re-raise to, so their errors are shown in a message box instead.
    ''' </summary>
    Private Sub buvEvents_AreaMeasured(ByVal measure As Double, ByVal Tablename As String, ByVal Fieldname As String) Handles MivolorViewer1.AreaMeasured

        On Error GoTo err_


        SaveMeasurement(measure, Tablename, Fieldname)

        Exit Sub

err_:
        MessageBox.Show("Exception: buvEvents_AreaMeasured " & Err.Number & ", " & Err.Description & ", " & Err.Source, System.Windows.Forms.Application.ProductName)

    End Sub

    Private Sub buvEvents_BearingMeasured(ByVal measure As Double, ByVal Tablename As String, ByVal Fieldname As String) Handles MivolorViewer1.BearingMeasured

        On Error GoTo err_


        SaveMeasurement(measure, Tablename, Fieldname)

        Exit Sub

err_:
        MessageBox.Show("Exception: buvEvents_BearingMeasured " & Err.Number & ", " & Err.Description & ", " & Err.Source, System.Windows.Forms.Application.ProductName)

    End Sub

    Private Sub buvEvents_DistanceMeasured(ByVal measure As Double, ByVal Tablename As String, ByVal Fieldname As String) Handles MivolorViewer1.DistanceMeasured

        On Error GoTo err_


        SaveMeasurement(measure, Tablename, Fieldname)

        Exit Sub

err_:
        MessageBox.Show("Exception: buvEvents_DistanceMeasured " & Err.Number & ", " & Err.Description & ", " & Err.Source, System.Windows.Forms.Application.ProductName)

    End Sub

    Private Sub buvEvents_ElevationMeasured(ByVal measure As Double, ByVal Tablename As String, ByVal Fieldname As String) Handles MivolorViewer1.ElevationMeasured

        On Error GoTo err_


        SaveMeasurement(measure, Tablename, Fieldname)

        Exit Sub

err_:
        MessageBox.Show("Exception: buvEvents_ElevationMeasured " & Err.Number & ", " & Err.Description & ", " & Err.Source, System.Windows.Forms.Application.ProductName)

    End Sub

    Private Sub buvEvents_HeightMeasured(ByVal measure As Double, ByVal Tablename As String, ByVal Fieldname As String) Handles MivolorViewer1.HeightMeasured

        On Error GoTo err_


        SaveMeasurement(measure, Tablename, Fieldname)

        Exit Sub

err_:
        MessageBox.Show("Exception: buvEvents_HeightMeasured " & Err.Number & ", " & Err.Description & ", " & Err.Source, System.Windows.Forms.Application.ProductName)

    End Sub

    Private Sub buvEvents_LocationXMeasured(ByVal measure As Double, ByVal Tablename As String, ByVal Fieldname As String) Handles MivolorViewer1.LocationXMeasured

        On Error GoTo err_


        SaveMeasurement(measure, Tablename, Fieldname)

        Exit Sub

err_:
        MessageBox.Show("Exception: buvEvents_LocationXMeasured " & Err.Number & ", " & Err.Description & ", " & Err.Source, System.Windows.Forms.Application.ProductName)

    End Sub

    Private Sub buvEvents_LocationYMeasured(ByVal measure As Double, ByVal Tablename As String, ByVal Fieldname As String) Handles MivolorViewer1.LocationYMeasured

        On Error GoTo err_


        SaveMeasurement(measure, Tablename, Fieldname)

        Exit Sub

err_:
        MessageBox.Show("Exception: buvEvents_LocationYMeasured " & Err.Number & ", " & Err.Description & ", " & Err.Source, System.Windows.Forms.Application.ProductName)

    End Sub

    ''' <summary>
    ''' A layout change rebuilds everything. Rectangles are cleared and recomputed, marker layers
    ''' are redrawn, all viewer layers are removed, and, if overlays are on, layers and features are
    ''' reloaded for every active view.
    ''' </summary>
    Private Sub buvEvents_LayoutChanged(ByVal layout_Renamed As String) Handles MivolorViewer1.LayoutChanged

        On Error GoTo err_

        ' Clearing the bounds first matters because UpdateAllBounds writes only active views.
        ' Without this step, a view that became inactive would keep its old rectangle.
        InitializeAllBounds()
        UpdateAllBounds()
        RefreshMap()
        MivolorViewer1.RemoveLayers(0, True, True, True)

        If overlays Then
            InitLayerNames()
            GetLayerNames()
            AddLayers()

            Dim viewIndex As Integer
            For viewIndex = 1 To 5
                If MivolorViewer1.IsViewActive(viewIndex) Then
                    AddFeatures(viewIndex)
                    ' Discrete views get their features transformed into image space, while other
                    ' views have each layer drawn directly. Only after all layers are handled is
                    ' the view repainted.
                    Dim discrete As Boolean = (MivolorViewer1.GetViewType(viewIndex) = "DISCRETE")
                    Dim layername As String
                    Dim enumLayer As IEnumerator = layernames.Values.GetEnumerator()
                    While enumLayer.MoveNext()
                        layername = enumLayer.Current
                        If discrete Then
                            MivolorViewer1.TransformFeatures(layername, viewIndex)
                        Else
                            MivolorViewer1.DrawLayer(layername, viewIndex)
                        End If
                    End While
                    MivolorViewer1.RepaintViewer(viewIndex)
                End If
            Next
        End If

        Exit Sub

err_:
        MessageBox.Show("Exception: buvEvents_LayoutChanged " & Err.Number & ", " & Err.Description & ", " & Err.Source, System.Windows.Forms.Application.ProductName)

    End Sub

    ''' <summary>
    ''' A mode change affects only the extents, so the overlays are left in place and only the
    ''' bounds and marker layers are rebuilt.
    ''' </summary>
    Private Sub buvEvents_ModeChanged(ByVal mode As String, ByVal viewIndex As Integer) Handles MivolorViewer1.ModeChanged

        On Error GoTo err_

        InitializeAllBounds()
        UpdateAllBounds()
        RefreshMap()

        Exit Sub

err_:
        MessageBox.Show("Exception: buvEvents_ModeChanged " & Err.Number & ", " & Err.Description & ", " & Err.Source, System.Windows.Forms.Application.ProductName)

    End Sub


    ''' <summary>
    ''' The corner arguments are not read here. UpdateAllBounds queries the viewer itself, and
    ''' features are re-projected only for this view, and only if it is active and discrete.
    ''' </summary>
    Private Sub buvEvents_ObliqueLoaded(ByVal id As String, ByVal width As Integer, ByVal height As Integer, ByVal ULx As Double, ByVal ULy As Double, ByVal URx As Double, ByVal URy As Double, ByVal LLx As Double, ByVal LLy As Double, ByVal LRx As Double, ByVal LRy As Double, ByVal viewIndex As Integer) Handles MivolorViewer1.ObliqueLoaded

        On Error GoTo err_

        UpdateAllBounds()
        RefreshMap()
        If overlays AndAlso (MivolorViewer1.IsViewActive(viewIndex) And (MivolorViewer1.GetViewType(viewIndex) = "DISCRETE")) Then
            AddFeatures(viewIndex)

            Dim layername As String
            Dim enumLayer As IEnumerator = layernames.Values.GetEnumerator()
            While enumLayer.MoveNext()
                layername = enumLayer.Current
                MivolorViewer1.TransformFeatures(layername, viewIndex)
            End While
            MivolorViewer1.RepaintViewer(viewIndex)
        End If

        Exit Sub

err_:
        MessageBox.Show("Exception: buvEvents_ObliqueLoaded " & Err.Number & ", " & Err.Description & ", " & Err.Source, System.Windows.Forms.Application.ProductName)

    End Sub
    ''' <summary>
    ''' The flag is stored first because every later overlay path checks it. Layers are always
    ''' removed, so withdrawing permission clears the overlays and granting it reloads them.
    ''' </summary>
    Private Sub buvEvents_OverlaysPermissionChanged(ByVal accept As Boolean) Handles MivolorViewer1.OverlaysPermissionChanged

        On Error GoTo err_

        overlays = accept

        MivolorViewer1.RemoveLayers(0, True, True, True)

        If overlays Then
            InitLayerNames()
            GetLayerNames()
            AddLayers()
            Dim discrete As Boolean
            Dim viewIndex As Integer
            For viewIndex = 1 To 5
                If MivolorViewer1.IsViewActive(viewIndex) Then
                    AddFeatures(viewIndex)
                    discrete = (MivolorViewer1.GetViewType(viewIndex) = "DISCRETE")
                    Dim layername As String
                    Dim enumLayer As IEnumerator = layernames.Values.GetEnumerator()
                    While enumLayer.MoveNext()
                        layername = enumLayer.Current
                        If discrete Then
                            MivolorViewer1.TransformFeatures(layername, viewIndex)
                        Else
                            MivolorViewer1.DrawLayer(layername, viewIndex)
                        End If
                    End While
                    ' Discrete views are redrawn after transformation, while other views only need
                    ' a repaint of the drawn layers.
                    If discrete Then
                        MivolorViewer1.RedrawViewer(viewIndex)
                    Else
                        MivolorViewer1.RepaintViewer(viewIndex)
                    End If
                End If
            Next
        End If

        Exit Sub

err_:
        MessageBox.Show("Exception: buvEvents_OverlaysPermissionChanged " & Err.Number & ", " & Err.Description & ", " & Err.Source, System.Windows.Forms.Application.ProductName)

    End Sub

    ''' <summary>
    ''' The marker layer is rebuilt only when the point actually moved, so repeated identical events
    ''' cost nothing.
    ''' </summary>
    Private Sub buvEvents_SelectedPointChanged(ByVal X As Double, ByVal Y As Double) Handles MivolorViewer1.SelectedPointChanged

        On Error GoTo err_

        If (selectedx <> X) Or (selectedy <> Y) Then
            selectedx = X
            selectedy = Y
            RefreshMap()
        End If

        Exit Sub

err_:
        MessageBox.Show("Exception: buvEvents_SelectedPointChanged " & Err.Number & ", " & Err.Description & ", " & Err.Source, System.Windows.Forms.Application.ProductName)

    End Sub

    ''' <summary>
    ''' Handles the viewer's extent change in three steps. It records new bounds and redraws
    ''' markers, optionally recenters the drawing on the viewer's centre point, then redraws mosaic
    ''' overlays. Errors whose number equals the one tested in the Catch block are not reported.
    ''' </summary>
    Private Sub buvEvents_ExtentChanged(ByVal ULx As Double, ByVal ULy As Double, ByVal URx As Double, ByVal URy As Double, ByVal LRx As Double, ByVal LRy As Double, ByVal LLx As Double, ByVal LLy As Double, ByVal X As Double, ByVal Y As Double, ByVal viewIndex As Integer) Handles MivolorViewer1.ExtentChanged

        Dim ulPoint As Double()
        Dim height As Double

        Try
            UpdateAllBounds()
            ' The drawing follows the viewer only when the viewer centers the map and this view is
            ' synchronized. The selected point then moves to the centre before the redraw.
            Dim follow As Boolean = (MivolorViewer1.CenterMapAtView) AndAlso (MivolorViewer1.IsViewSynchronized(viewIndex))
            If follow Then
                selectedx = X
                selectedy = Y
            End If
            ' A failed marker refresh is swallowed, so the drawing zoom and the overlay redraw
            ' below still run.
            Try
                RefreshMap()
            Catch
            End Try
            'otherwise BoundLayer not refreshed correctly

            ReDim ulPoint(2)

            If follow Then
                SetActiveDocument()

                If doc IsNot Nothing Then
                    ulPoint(0) = X
                    ulPoint(1) = Y
                    ulPoint(2) = 0

                    ' Reusing the current VIEWSIZE keeps the drawing's view height unchanged, so
                    ' ZoomCenter only moves the centre to the viewer's X and Y.
                    height = doc.GetVariable("VIEWSIZE")
                    doc.Application.ZoomCenter(ulPoint, height)
                End If
            End If

            ' Only MOSAIC views are redrawn here. Discrete views get their features when an
            ' oblique image loads.
            If overlays Then

                Dim view As Integer
                For view = 1 To 5
                    If (MivolorViewer1.IsViewActive(view)) And (MivolorViewer1.GetViewType(view) = "MOSAIC") Then
                        AddFeatures(view)

                        Dim layername As String
                        Dim enumLayer As IEnumerator = layernames.Values.GetEnumerator()
                        While enumLayer.MoveNext()
                            layername = enumLayer.Current
                            MivolorViewer1.DrawLayer(layername, view)
                        End While
                        MivolorViewer1.RepaintViewer(view)
                    End If
                Next
            End If

        Catch
            If Err.Number <> &H802000C3 Then
                MessageBox.Show("Exception: buvEvents_ExtentChanged " & Err.Number & ", " & Err.Description & ", " & Err.Source, System.Windows.Forms.Application.ProductName)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Reloads layers and features for every active view using the same steps as the permission
    ''' handler. It does nothing while overlays are off.
    ''' </summary>
    Private Sub buvEvents_ReloadOverlaysClicked() Handles MivolorViewer1.ReloadOverlaysClicked

        On Error GoTo err_


        If overlays = False Then
            Exit Sub
        End If

        MivolorViewer1.RemoveLayers(0, True, True, True)
        InitLayerNames()
        GetLayerNames()
        AddLayers()

        Dim discrete As Boolean
        Dim viewIndex As Integer
        For viewIndex = 1 To 5
            If MivolorViewer1.IsViewActive(viewIndex) Then
                AddFeatures(viewIndex)
                discrete = (MivolorViewer1.GetViewType(viewIndex) = "DISCRETE")
                Dim layername As String
                Dim enumLayer As IEnumerator = layernames.Values.GetEnumerator()
                While enumLayer.MoveNext()
                    layername = enumLayer.Current
                    If discrete Then
                        MivolorViewer1.TransformFeatures(layername, viewIndex)
                    Else
                        MivolorViewer1.DrawLayer(layername, viewIndex)
                    End If
                End While
                If discrete Then
                    MivolorViewer1.RedrawViewer(viewIndex)
                Else
                    MivolorViewer1.RepaintViewer(viewIndex)
                End If
            End If
        Next

        Exit Sub

err_:
        MessageBox.Show("Exception: buvEvents_ReloadOverlaysClicked " & Err.Number & ", " & Err.Description & ", " & Err.Source, System.Windows.Forms.Application.ProductName)

    End Sub
#End Region

#Region "Bound Layer For Visible and Total Extend"

    ''' <summary>
    ''' Resets all five slots of both arrays, so RefreshLayer draws no rectangle until
    ''' UpdateAllBounds fills them again.
    ''' </summary>
    Private Sub InitializeAllBounds()

        On Error GoTo err_

        VisibleExtents(0) = Nothing
        VisibleExtents(1) = Nothing
        VisibleExtents(2) = Nothing
        VisibleExtents(3) = Nothing
        VisibleExtents(4) = Nothing
        TotalExtents(0) = Nothing
        TotalExtents(1) = Nothing
        TotalExtents(2) = Nothing
        TotalExtents(3) = Nothing
        TotalExtents(4) = Nothing

        Exit Sub

err_:
        If Err.Number <> 0 Then Err.Raise(Err.Number, "InitializeAllBounds", Err.Description)
    End Sub


    ''' <summary>
    ''' Each active view receives a new total bound and a new visible bound. Inactive views keep
    ''' whatever their slots held before.
    ''' </summary>
    Private Sub UpdateAllBounds()

        On Error GoTo err_

        Dim viewIndex As Integer
        For viewIndex = 1 To 5
            If MivolorViewer1.IsViewActive(viewIndex) Then
                ExtentChanged(MivolorViewer1.GetTotalULx(viewIndex), MivolorViewer1.GetTotalULy(viewIndex), MivolorViewer1.GetTotalURx(viewIndex), MivolorViewer1.GetTotalURy(viewIndex), MivolorViewer1.GetTotalLRx(viewIndex), MivolorViewer1.GetTotalLRy(viewIndex), MivolorViewer1.GetTotalLLx(viewIndex), MivolorViewer1.GetTotalLLy(viewIndex), TotalExtents, viewIndex)
                ExtentChanged(MivolorViewer1.GetVisibleULx(viewIndex), MivolorViewer1.GetVisibleULy(viewIndex), MivolorViewer1.GetVisibleURx(viewIndex), MivolorViewer1.GetVisibleURy(viewIndex), MivolorViewer1.GetVisibleLRx(viewIndex), MivolorViewer1.GetVisibleLRy(viewIndex), MivolorViewer1.GetVisibleLLx(viewIndex), MivolorViewer1.GetVisibleLLy(viewIndex), VisibleExtents, viewIndex)
            End If
        Next

        Exit Sub

err_:
        If Err.Number <> 0 Then Err.Raise(Err.Number, "UpdateAllBounds", Err.Description)
    End Sub

    ''' <summary>
    ''' A new Bound is created on every call, so no two slots share an instance. It is stored at
    ''' viewIndex - 1, for example view 3 goes to slot 2. A viewIndex outside 1 to 5 raises an
    ''' error, which is re-raised to the caller.
    ''' </summary>
    Private Sub ExtentChanged(ByVal ULx As Double, ByVal ULy As Double, ByVal URx As Double, ByVal URy As Double, ByVal LRx As Double, ByVal LRy As Double, ByVal LLx As Double, ByVal LLy As Double, ByRef bounds As Bound(), ByVal viewIndex As Integer)

        On Error GoTo err_

        Dim bound As Bound
        bound = New Bound
        bound.SetValues(ULx, ULy, URx, URy, LRx, LRy, LLx, LLy)

        bounds(viewIndex - 1) = bound

        Exit Sub

err_:
        If Err.Number <> 0 Then Err.Raise(Err.Number, "ExtentChanged", Err.Description)
    End Sub

    ''' <summary>
    ''' Each marker layer is rebuilt when its viewer flag is on and deleted when it is off. The
    ''' selected-point layer shows whenever either extent layer shows.
    ''' </summary>
    Private Sub RefreshMap()

        On Error GoTo err_

        If MivolorViewer1.ShowVisibleExtents Then
            RefreshLayer("FentafenMivoLorVisibleExtent")
        Else
            DeleteLayer("FentafenMivoLorVisibleExtent")
        End If

        If MivolorViewer1.ShowTotalExtents Then
            RefreshLayer("FentafenMivoLorTotalExtent")
        Else
            DeleteLayer("FentafenMivoLorTotalExtent")
        End If

        If MivolorViewer1.ShowVisibleExtents Or MivolorViewer1.ShowTotalExtents Then
            RefreshLayer("FentafenMivoLorSelectedPoint")
        Else
            DeleteLayer("FentafenMivoLorSelectedPoint")
        End If

        Exit Sub

err_:
        If Err.Number <> 0 Then Err.Raise(Err.Number, "RefreshMap", Err.Description)
    End Sub

#End Region


    Private Sub DocEvents_BeginDocClose(ByRef Cancel As Boolean) Handles DocEvents.BeginDocClose
        DocEvents = Nothing
    End Sub

    Private Sub DocEvents_EndCommand(ByVal CommandName As String) Handles DocEvents.EndCommand

        On Error GoTo err_


        SetActiveDocument()

        Dim objCoords As Object

        If (doc IsNot Nothing) And (MivolorViewer1.CenterViewAtMap) And ((CommandName = "ZOOM") Or (CommandName = "PAN")) Then
            objCoords = doc.GetVariable("VIEWCTR")
            With MivolorViewer1
                If .IsNearToLastCoord(objCoords.GetValue(0), objCoords.GetValue(1), 30) Then Exit Sub
                .GoToCoord(objCoords.GetValue(0), objCoords.GetValue(1))
            End With
        End If
        Exit Sub
err_:
    End Sub

    Private Sub ActivatedDocumentChanged(ByVal sender As Object, ByVal e As Autodesk.AutoCAD.ApplicationServices.DocumentCollectionEventArgs)
        Try
            doc = acadApp.ActiveDocument
            DocEvents = acadApp.ActiveDocument

        Catch
            doc = Nothing
        End Try
    End Sub

    Private Sub OnDocumentDestroyed(ByVal sender As Object, ByVal e As Autodesk.AutoCAD.ApplicationServices.DocumentDestroyedEventArgs)
        doc = Nothing
    End Sub

#Region "AutoCAD functions"
    ''' <summary>
    ''' Rebuilds one marker layer from the current state. An existing layer that is turned off is
    ''' left untouched, so hiding it stops updates. A missing layer is created with its colour. All
    ''' entities on the layer are erased before it is redrawn, so for example two active views yield
    ''' exactly two rectangles.
    ''' </summary>
    Private Sub RefreshLayer(ByRef layername As [String])
        On Error GoTo err_


        SetActiveDocument()
        If doc Is Nothing Then Exit Sub

        Dim layer As Autodesk.AutoCAD.Interop.Common.AcadLayer
        layer = FindLayer(layername)

        If layer IsNot Nothing Then
            If (layer.LayerOn = False) Then Exit Sub
        End If

        If layer Is Nothing Then
            AddLayer(layername)
        End If

        DeleteAll(layername)

        Dim bound As Bound
        Dim point As Double()
        ReDim point(2)

        Dim polyline As Autodesk.AutoCAD.Interop.Common.AcadLWPolyline

        Select Case layername
            Case "FentafenMivoLorVisibleExtent"
                Dim j As Integer
                For j = 1 To 5
                    If (VisibleExtents(j - 1) IsNot Nothing) Then
                        bound = VisibleExtents(j - 1)
                        ' Slots that are Nothing or not initialised are skipped. AsPolyline adds
                        ' the rectangle to the document on the given layer.
                        If (bound.initialized) Then
                            polyline = bound.AsPolyline(doc, layername)
                        End If
                    End If
                Next

            Case "FentafenMivoLorTotalExtent"
                Dim j As Integer
                For j = 1 To 5
                    If (TotalExtents(j - 1) IsNot Nothing) Then
                        bound = TotalExtents(j - 1)
                        If (bound.initialized) Then
                            polyline = bound.AsPolyline(doc, layername)
                        End If
                    End If
                Next

            Case "FentafenMivoLorSelectedPoint"
                If (selectedx <> -999) And (selectedy <> -999) Then
                    point(0) = selectedx
                    point(1) = selectedy
                    point(2) = 0
                    Dim newPoint As Autodesk.AutoCAD.Interop.Common.AcadPoint
                    newPoint = doc.ModelSpace.AddPoint(point)
                    newPoint.Layer = layername
                    ' PDMODE and PDSIZE are drawing-wide settings, so they change how every point
                    ' entity in the drawing is displayed, not just this marker.
                    doc.SetVariable("PDMODE", 2)
                    doc.SetVariable("PDSIZE", 0)
                End If


        End Select
        Exit Sub
err_:
        If Err.Number <> 0 Then Err.Raise(Err.Number, "RefreshLayer: " & Err.Source, Err.Description)
    End Sub

    ''' <summary>
    ''' Creates the layer by name and colours the three marker layers. Any other name keeps the
    ''' colour the Layers collection gives it.
    ''' </summary>
    Public Sub AddLayer(ByRef layername As [String])

        On Error GoTo err_

        SetActiveDocument()
        If doc Is Nothing Then Exit Sub

        Dim layer As Autodesk.AutoCAD.Interop.Common.AcadLayer
        layer = doc.Layers.Add(layername)

        Select Case layername
            Case "FentafenMivoLorVisibleExtent"
                layer.color = Autodesk.AutoCAD.Interop.Common.AcColor.acRed
            Case "FentafenMivoLorTotalExtent"
                layer.color = Autodesk.AutoCAD.Interop.Common.AcColor.acBlue
            Case "FentafenMivoLorSelectedPoint"
                layer.color = Autodesk.AutoCAD.Interop.Common.AcColor.acRed
        End Select

        Exit Sub
err_:
        If Err.Number <> 0 Then Err.Raise(Err.Number, "AddLayer", Err.Description)
    End Sub

    ''' <summary>
    ''' Case-insensitive linear search of the drawing's layers. It returns Nothing when there is no
    ''' document or no match.
    ''' </summary>
    Public Function FindLayer(ByRef layername As [String]) As Autodesk.AutoCAD.Interop.Common.AcadLayer

        On Error GoTo err_

        FindLayer = Nothing

        SetActiveDocument()
        If doc Is Nothing Then Exit Function

        Dim i As Integer
        For i = 0 To doc.Layers.Count - 1
            If doc.Layers.Item(i).Name.ToUpper = layername.ToUpper Then
                Return doc.Layers.Item(i)
            End If
        Next
        Exit Function

err_:
        If Err.Number <> 0 Then Err.Raise(Err.Number, "FindLayer", Err.Description)
    End Function
    ''' <summary>
    ''' Walks the whole model space and erases every entity on the named layer, comparing layer
    ''' names case-insensitively. The cost grows with the size of the drawing.
    ''' </summary>
    Public Sub DeleteAll(ByRef layername As [String])

        On Error GoTo err_

        SetActiveDocument()
        If doc Is Nothing Then Exit Sub

        Dim entity As Autodesk.AutoCAD.Interop.Common.AcadEntity
        Dim item As IEnumerator = doc.ModelSpace.GetEnumerator
        While item.MoveNext
            entity = item.Current
            If (entity.Layer.ToUpper = layername.ToUpper) Then
                entity.Delete()
            End If
        End While

        Exit Sub

err_:
        If Err.Number <> 0 Then Err.Raise(Err.Number, "DeleteAll", Err.Description)
    End Sub

    ''' <summary>
    ''' Entities on the layer are erased first, then the first case-insensitive match is deleted and
    ''' the search ends. A name with no match does nothing.
    ''' </summary>
    Public Sub DeleteLayer(ByRef layername As [String])

        On Error GoTo err_

        SetActiveDocument()
        If doc Is Nothing Then Exit Sub

        Dim i As Integer
        For i = 0 To doc.Layers.Count - 1
            If doc.Layers.Item(i).Name.ToUpper = layername.ToUpper Then
                DeleteAll(layername)
                doc.Layers.Item(i).Delete()
                Exit Sub
            End If
        Next

        Exit Sub
err_:
        If Err.Number <> 0 Then Err.Raise(Err.Number, "DeleteLayer", Err.Description)
    End Sub
#End Region

#Region "Save measurement as..."


    ''' <summary>
    ''' Confirms with the user, then dispatches on Tablename. The sub-option "&lt;None&gt;" aborts
    ''' without asking.
    ''' </summary>
    Private Sub SaveMeasurement(ByVal measure As Double, ByVal Tablename As String, ByVal Fieldname As String)

        On Error GoTo err_


        Dim answer As DialogResult
        Dim height As String

        If Fieldname = "<None>" Then Exit Sub


        answer = MessageBox.Show("Saving measuring " & measure & " using method " & Tablename & " and sub-option " & Fieldname, "FentafenMIVOLOR", MessageBoxButtons.YesNo)
        height = ""

        If answer = DialogResult.Yes Then

            ' Extrusion never asks for a height, so 0 is kept. For the other methods, the answer
            ' to the prompt (default "10") is converted to a Double when it is passed to the
            ' helpers.
            height = 0
            If Tablename <> "<Save as extrusion (only for heights)>" Then
                height = InputBox("Default text height in map units:", "FentafenMIVOLOR", "10")
            End If

            ' The fixed cases must match the strings built in SetTableInfo exactly. Any other
            ' Tablename is treated as an Object Data table name.
            Select Case Tablename

                Case "<Save as text>"
                    AddText(measure, height)
                Case "<Save as dimension>"
                    AddDimension(measure, Fieldname, height)
                Case "<Save as attribute>"
                    AddAttribute(measure, Fieldname, height)

                Case "<Save as extrusion (only for heights)>"
                    ExtrudeEntity(measure)
                Case Else
                    SaveAsDataObject(measure, Tablename, Fieldname)
            End Select



        End If
        Exit Sub
err_:
        If Err.Number <> 0 Then Err.Raise(Err.Number, "SaveMeasurement", Err.Description)
    End Sub


    ''' <summary>
    ''' Places the measured value as a text entity at a picked point. The Double is converted to
    ''' text by the interop call.
    ''' </summary>
    Private Sub AddText(ByVal measure As Double, ByVal height As Double)

        Dim insert As Object
        Dim newText As Autodesk.AutoCAD.Interop.Common.AcadText

        On Error GoTo err_

        SetActiveDocument()
        If doc Is Nothing Then Exit Sub

        insert = doc.Utility.GetPoint(, "Enter a point for text position: ")
        newText = doc.ModelSpace.AddText(measure, insert, height)
        newText.Update()

        Exit Sub
err_:
        If Err.Number <> 0 Then Err.Raise(Err.Number, "AddText", Err.Description)
    End Sub

    ''' <summary>
    ''' Asks for the dimension points, then overrides the dimension text with the measured value, so
    ''' the displayed number is the measurement rather than the distance between the picked points.
    ''' Field names other than the two handled ones do nothing.
    ''' </summary>
    Private Sub AddDimension(ByVal measure As Double, ByVal Fieldname As String, ByVal height As Double)

        Dim insert1 As Object
        Dim insert2 As Object
        Dim dimPos As Object

        Dim newDim As Autodesk.AutoCAD.Interop.Common.AcadDimAligned
        Dim newDimAngular As Autodesk.AutoCAD.Interop.Common.AcadDimAngular

        On Error GoTo err_

        SetActiveDocument()
        If doc Is Nothing Then Exit Sub

        If Fieldname = "Linear dimension" Then

            insert1 = doc.Utility.GetPoint(, "Enter a point for dimension fisrt point: ")
            insert2 = doc.Utility.GetPoint(, "Enter a point for dimension second point: ")
            dimPos = doc.Utility.GetPoint(, "Enter a point for dimension position: ")

            newDim = doc.ModelSpace.AddDimAligned(insert1, insert2, dimPos)
            newDim.TextOverride = measure
            newDim.TextHeight = height
            newDim.ArrowheadSize = 0

            newDim.Update()
        ElseIf Fieldname = "Angular dimension" Then
            Dim arcV As Object
            arcV = doc.Utility.GetPoint(, "Enter a point for angular vertex: ")

            insert1 = doc.Utility.GetPoint(, "Enter a point for first reference point: ")
            insert2 = doc.Utility.GetPoint(, "Enter a point for second reference point: ")
            dimPos = doc.Utility.GetPoint(, "Enter a point for dimension position: ")

            newDimAngular = doc.ModelSpace.AddDimAngular(arcV, insert1, insert2, dimPos)
            newDimAngular.TextOverride = measure
            newDimAngular.TextHeight = height
            newDimAngular.ArrowheadSize = 0

            newDimAngular.Update()
        End If

        Exit Sub
err_:
        If Err.Number <> 0 Then Err.Raise(Err.Number, "AddDimension", Err.Description)
    End Sub

    ''' <summary>
    ''' Uses a block named after the field, reusing an existing definition or creating one at the
    ''' origin. It sets or adds an attribute whose tag is also the field name, with the measurement
    ''' as its value, then inserts the block at a picked point with unit scale and no rotation.
    ''' </summary>
    Private Sub AddAttribute(ByVal measure As Double, ByVal Fieldname As String, ByVal height As Double)

        Dim pt As Object
        Dim blk As Autodesk.AutoCAD.Interop.Common.AcadBlock = Nothing
        Dim attDef As Autodesk.AutoCAD.Interop.Common.AcadAttribute
        Dim blkRef As Autodesk.AutoCAD.Interop.Common.AcadBlockReference

        Dim insertPt(2) As Double
        Dim defFound As Boolean
        Dim mode As Autodesk.AutoCAD.Interop.Common.AcAttributeMode

        Dim Prompt As String = ""


        On Error GoTo err_


        SetActiveDocument()
        If doc Is Nothing Then Exit Sub

        insertPt(0) = 0 : insertPt(1) = 0 : insertPt(2) = 0
        defFound = False
        Dim i As Integer
        ' Case-sensitive search of the block table. If no block matches, blk holds the last block
        ' examined until the Add below replaces it.
        For i = 0 To doc.Blocks.Count - 1
            blk = doc.Blocks.Item(i)
            If blk.Name = Fieldname Then
                defFound = True
                Exit For
            End If
        Next

        If defFound = False Then
            blk = doc.Blocks.Add(insertPt, Fieldname)
        End If

        'Set the attribute mode to Normal
        mode = Autodesk.AutoCAD.Interop.Common.AcAttributeMode.acAttributeModeNormal
        Prompt = ""


        pt = doc.Utility.GetPoint(, "Enter a point for block with attribute: ")
        If Not blk Is Nothing Then
            ' The block's attribute definition takes the new value as its default. A block without
            ' one, as a cancelled pick leaves it, is given one.
            defFound = False
            For i = 0 To blk.Count - 1
                If TypeOf blk.Item(i) Is Autodesk.AutoCAD.Interop.Common.AcadAttribute Then
                    attDef = blk.Item(i)
                    If attDef.TagString = Fieldname Then
                        attDef.TextString = measure
                        attDef.Height = height
                        defFound = True
                    End If
                End If
            Next
            ' A new attribute is placed at the block's base point (0,0,0), using the normal mode
            ' and an empty prompt.
            If Not defFound Then attDef = blk.AddAttribute(height, mode, Prompt, insertPt, Fieldname, measure)
        End If

        'insert the block
        blkRef = doc.ModelSpace.InsertBlock(pt, Fieldname, 1, 1, 1, 0)

        Exit Sub
err_:
        If Err.Number <> 0 Then Err.Raise(Err.Number, "AddAttribute", Err.Description)
    End Sub


    ''' <summary>
    ''' Lets the user select objects on screen and extrudes each region by the measured value with
    ''' no taper. Selected objects that are not regions are ignored.
    ''' </summary>
    Private Sub ExtrudeEntity(ByVal measure As Double)

        Dim selSet As Autodesk.AutoCAD.Interop.AcadSelectionSet, ent As Autodesk.AutoCAD.Interop.Common.AcadEntity
        Dim regObj As Autodesk.AutoCAD.Interop.Common.AcadRegion, bodyObj As Autodesk.AutoCAD.Interop.Common.Acad3DSolid

        On Error GoTo err_


        SetActiveDocument()
        If doc Is Nothing Then Exit Sub
        ' The selection-set name combines a fixed prefix with the current time. It is deleted on
        ' every exit path, including the error path, so the name does not stay in the drawing.
        selSet = doc.SelectionSets.Add("Fentafen" & DateTime.Now)
        selSet.SelectOnScreen()
        If selSet.Count = 0 Then
            selSet.Delete()
            Exit Sub
        End If
        Dim l As Integer

        For l = 0 To selSet.Count - 1
            ent = selSet.Item(l)
            If ent.ObjectName = "AcDbRegion" Then
                regObj = ent
                bodyObj = doc.ModelSpace.AddExtrudedSolid(regObj, measure, 0.0#)
            End If
        Next l
        selSet.Delete()

        Exit Sub
err_:
        If Not selSet Is Nothing Then selSet.Delete()
        If Err.Number <> 0 Then Err.Raise(Err.Number, "ExtrudeEntity", Err.Description)
    End Sub

    ''' <summary>
    ''' Attaches the measurement as an Object Data record, using the managed Map API. It checks that
    ''' the table and field exist, asks for exactly one entity, creates a record initialised from
    ''' the table, sets the one column and attaches the record. Only AutoCAD runtime exceptions are
    ''' caught here; other errors reach SaveMeasurement's handler.
    ''' </summary>
    Private Sub SaveAsDataObject(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String)
        Try
            'Get reference of Map ODTables
            Dim m_ODTables As Autodesk.Gis.Map.ObjectData.Tables
            m_ODTables = Autodesk.Gis.Map.HostMapApplicationServices.Application.ActiveProject.ODTables
            'Is the Object Table for the selected option set?
            If m_ODTables(tablename) Is Nothing Then
                MsgBox("Object table " & tablename & " not found.", MsgBoxStyle.OkOnly, "Fentafen plug-in")
                Exit Sub
            End If

            ' Get the Object Table
            Dim m_Table As Autodesk.Gis.Map.ObjectData.Table
            m_Table = m_ODTables(tablename)

            'Is the Field Definition for the selected option set?
            Dim fieldFound As Boolean = False
            Dim fieldIndex As Integer
            ' The loop runs to the end even after a match, because it only checks whether the
            ' field exists. GetColumnIndex then finds the column's position.
            For fieldIndex = 0 To m_Table.FieldDefinitions.Count - 1
                If m_Table.FieldDefinitions(fieldIndex).Name = fieldname Then
                    fieldFound = True
                End If
            Next
            If Not fieldFound Then
                MsgBox("Field " & fieldname & " in object table " & tablename & " not found.", MsgBoxStyle.OkOnly, "Fentafen plug-in")
                Exit Sub
            End If

            Dim columnIndex = m_Table.FieldDefinitions.GetColumnIndex(fieldname)

            ' Set the selection options
            Dim selOpts As New PromptSelectionOptions()
            selOpts.SingleOnly = True
            selOpts.SinglePickInSpace = True
            selOpts.MessageForAdding = "Select an entity:"

            'Select an Entity to add a record!
            AcadEditor.WriteMessage(vbCrLf & " Please select an entity to add a record: ")

            Dim selRes As PromptSelectionResult = AcadEditor.GetSelection(selOpts)

            ' Return if the user cancels
            If selRes.Status <> PromptStatus.OK Then
                AcadEditor.WriteMessage(vbCrLf & " User cancelled! ")
                Return
            End If

            ' Get the objectId
            Dim IDs As ObjectId() = selRes.Value.GetObjectIds()
            ' SingleOnly should yield one object, but the count is still checked before IDs(0) is
            ' used.
            If IDs.Length <> 1 Then
                AcadEditor.WriteMessage(vbCrLf & " Invalid selection! ")
                Return
            End If

            'Create an Object Data record        
            Dim record As Autodesk.Gis.Map.ObjectData.Record = Autodesk.Gis.Map.ObjectData.Record.Create()
            m_Table.InitRecord(record)

            ' Set the value
            Dim mapValue As Autodesk.Gis.Map.Utilities.MapValue = record(columnIndex)
            mapValue.Assign(measure)

            ' Add record to the table and attach to the selected entity 
            m_Table.AddRecord(record, IDs(0))
            AcadEditor.WriteMessage(vbCrLf & " ObjectData record added successfully. ")

        Catch ex As Autodesk.AutoCAD.Runtime.Exception

            AcadEditor.WriteMessage("Error: SaveAsDataObject " & ex.Message)
            AcadEditor.WriteMessage(vbCrLf & " Failed to add ObjectData record. ")

        End Try
    End Sub
#End Region

#Region "layers to render object in map window"

    ''' <summary>
    ''' Must run before GetLayerNames, which only adds entries, or layers from earlier loads would
    ''' be repeated.
    ''' </summary>
    Private Sub InitLayerNames()
        layernames = New OrderedDictionary()
    End Sub

    ''' <summary>
    ''' Collects every layer that is turned on, except the three marker layers (compared
    ''' case-insensitively), so the plug-in's own rectangles and point are never copied into the
    ''' viewer.
    ''' </summary>
    Private Sub GetLayerNames()
        Dim layername As [String] = ""


        On Error GoTo err_


        SetActiveDocument()
        If doc Is Nothing Then Exit Sub

        If MivolorViewer1 Is Nothing Then Exit Sub

        Dim item As Autodesk.AutoCAD.Interop.Common.AcadLayer
        Dim itemEnumerator As IEnumerator = doc.Layers.GetEnumerator
        While itemEnumerator.MoveNext
            item = itemEnumerator.Current
            layername = item.Name
            If _
                (layername.ToUpper <> "FentafenMivoLorVisibleExtent".ToUpper) And _
                (layername.ToUpper <> "FentafenMivoLorTotalExtent".ToUpper) And _
                (layername.ToUpper <> "FentafenMivoLorSelectedPoint".ToUpper) And _
                (item.LayerOn) Then
                layernames.Add(Guid.NewGuid.ToString, layername)
            End If

        End While

        Exit Sub
err_:
        If Err.Number <> 0 Then Err.Raise(Err.Number, "GetLayerNames", Err.Description)
    End Sub

    ''' <summary>
    ''' Walks layernames from last to first by index, so the viewer receives layers in reverse
    ''' drawing order. With three layers, the indexes used are 2, 1, then 0.
    ''' </summary>
    Private Sub AddLayers(Optional ByVal viewIndex As Integer = 0, Optional ByVal activeViews As Boolean = False)

        On Error GoTo err_

        Dim i As Integer
        For i = layernames.Count To 1 Step -1
            MivolorViewer1.AddVectorLayer(layernames.Item(i - 1), viewIndex, activeViews, False)
        Next

        Exit Sub

err_:
        If Err.Number <> 0 Then Err.Raise(Err.Number, "AddLayers", Err.Description)
    End Sub

    ''' <summary>
    ''' Case-insensitive lookup over the drawing's layers. Any error returns Nothing instead of
    ''' being raised.
    ''' </summary>
    Private Function GetLayerByName(ByVal name_Renamed As String) As Autodesk.AutoCAD.Interop.Common.AcadLayer
        Dim layername As String = ""

        On Error GoTo err_


        SetActiveDocument()
        If doc Is Nothing Then
            Return Nothing
        End If

        Dim item As Autodesk.AutoCAD.Interop.Common.AcadLayer
        Dim itemEnumerator As IEnumerator = doc.Layers.GetEnumerator
        While itemEnumerator.MoveNext
            item = itemEnumerator.Current
            layername = item.Name
            If (layername.ToUpper = name_Renamed.ToUpper) Then
                Return item
            End If
        End While

        Return Nothing

err_:
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs in two phases. First, each listed layer's old features are optionally removed and its
    ''' pen is rebuilt from the layer colour and lineweight. Then every entity inside or crossing
    ''' the view's total extent is styled, if it does not follow its layer, and sent to the viewer.
    ''' </summary>
    Private Sub AddFeatures(ByVal viewIndex As Integer, Optional ByVal removePrevious As Boolean = True)
        Dim layername As [String]
        Dim enumLayer As IEnumerator
        Dim selectionCount As Integer

        Dim layer As Autodesk.AutoCAD.Interop.Common.AcadLayer


        On Error GoTo err_

        enumLayer = layernames.Values.GetEnumerator()
        While enumLayer.MoveNext()
            layername = enumLayer.Current
            If (removePrevious) Then
                MivolorViewer1.RemoveAllFeatures(layername, viewIndex)
            End If
            layer = GetLayerByName(layername)
            If (layer IsNot Nothing) Then
                MivolorViewer1.ClearSymbolsInLayerStyle(layername)
                MivolorViewer1.ClearPensInLayerStyle(layername)
                MivolorViewer1.ClearBrushesInLayerStyle(layername)
                SetLayerStyle(layer, viewIndex)
            End If
        End While


        selectionCount = 0

        SetActiveDocument()
        If doc Is Nothing Then Exit Sub

        Dim ss As Autodesk.AutoCAD.Interop.AcadSelectionSet = doc.SelectionSets.Add("Fentafen" & DateTime.Now)
        Dim mode As Autodesk.AutoCAD.Interop.Common.AcSelect = Autodesk.AutoCAD.Interop.Common.AcSelect.acSelectionSetCrossingPolygon
        Dim ulx, uly, urx, ury, llx, lly, lrx, lry As Double
        ulx = MivolorViewer1.GetTotalULx(viewIndex)
        uly = MivolorViewer1.GetTotalULy(viewIndex)
        urx = MivolorViewer1.GetTotalURx(viewIndex)
        ury = MivolorViewer1.GetTotalURy(viewIndex)
        llx = MivolorViewer1.GetTotalLLx(viewIndex)
        lly = MivolorViewer1.GetTotalLLy(viewIndex)
        lrx = MivolorViewer1.GetTotalLRx(viewIndex)
        lry = MivolorViewer1.GetTotalLRy(viewIndex)

        ' Four corners of three coordinates each, in the order UL, UR, LR, LL, so the polygon runs
        ' around the extent without crossing itself.
        Dim corners(11) As Double
        corners(0) = ulx : corners(1) = uly : corners(2) = 0
        corners(3) = urx : corners(4) = ury : corners(5) = 0
        corners(6) = lrx : corners(7) = lry : corners(8) = 0
        corners(9) = llx : corners(10) = lly : corners(11) = 0


        ss.SelectByPolygon(mode, corners)

        Dim bIsByLayer As Boolean
        Dim e As Autodesk.AutoCAD.Interop.Common.AcadEntity

        Dim enumSS As IEnumerator = ss.GetEnumerator()
        While enumSS.MoveNext
            e = enumSS.Current
            ' An entity that takes both colour and lineweight from its layer uses the layer pen.
            ' Any other entity gets its own pen before it is added.
            bIsByLayer = IsByLayer(e)
            If Not bIsByLayer Then
                SetFeatureStyle(e)
            End If
            AddVectorFeature2(e, viewIndex, bIsByLayer)
        End While

        ss.Delete()

        Exit Sub

err_:
        If Not ss Is Nothing Then ss.Delete()
        If Err.Number <> 0 Then Err.Raise(Err.Number, "AddFeatures", Err.Description)
    End Sub

#End Region

    ''' <summary>
    ''' Sets the product name and starts the AutoCAD session link. It resets overlays, bounds and
    ''' the selected point to their empty states, creates the colour helper and subscribes to
    ''' document activation and destruction.
    ''' </summary>
    Private Sub Form_Load()

        On Error GoTo err_


        MivolorViewer1.SetProductNameAndVersion("FentafenMIVOLOR plug-in for AutoCAD", "4.0.0")
        acadApp = DirectCast(CreateObject("AutoCAD.Application.19.1"), Autodesk.AutoCAD.Interop.AcadApplication)


        selectionCount = 0

        overlays = False


        VisibleExtents(0) = Nothing
        VisibleExtents(1) = Nothing
        VisibleExtents(2) = Nothing
        VisibleExtents(3) = Nothing
        VisibleExtents(4) = Nothing
        TotalExtents(0) = Nothing
        TotalExtents(1) = Nothing
        TotalExtents(2) = Nothing
        TotalExtents(3) = Nothing
        TotalExtents(4) = Nothing


        ' -999 is the "no selected point" value tested by RefreshLayer.
        selectedx = -999
        selectedy = -999

        aColors = New AcadColors()

        ' These handlers keep doc in step, because SetActiveDocument only fills doc while it is
        ' Nothing.
        AddHandler Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.DocumentActivated, AddressOf ActivatedDocumentChanged
        AddHandler Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.DocumentDestroyed, AddressOf OnDocumentDestroyed

        Exit Sub

err_:
        MessageBox.Show("UserControl_Show error " & Err.Description & " " & Err.Source, System.Windows.Forms.Application.ProductName)
    End Sub

    Private Sub UserControl_Terminate()
        DocEvents = Nothing
    End Sub


    ''' <summary>
    ''' Waits for the user to pick a point in the drawing and moves the viewer to its X and Y. The
    ''' picked point is a three-element array, and its Z is ignored.
    ''' </summary>
    Private Sub SearchImage()

        On Error GoTo err_

        Dim pt As Object

        SetActiveDocument()

        If doc Is Nothing Then
            MessageBox.Show("No active document present")
            Exit Sub
        End If

        pt = doc.Utility.GetPoint()

        MivolorViewer1.GoToCoord(pt.GetValue(0), pt.GetValue(1))

        Exit Sub

err_:
        If Err.Number <> 0 Then Err.Raise(Err.Number, "SearchImage", Err.Description)
    End Sub

#Region "Feature Sytles"


    ''' <summary>
    ''' Sends one entity to the viewer through its vertex buffer. Light polylines and lines go out
    ''' as polylines and points as points, all on the entity's own layer. Other entity types start
    ''' an empty buffer and add nothing.
    ''' </summary>
    Private Sub AddVectorFeature2(ByRef elem As Autodesk.AutoCAD.Interop.Common.AcadEntity, ByVal viewIndex As Integer, ByVal IsByLayer As Boolean)


        Dim layername As String = ""
        Dim acadEntity As Autodesk.AutoCAD.Interop.Common.AcadEntity

        On Error GoTo err_

        acadEntity = elem

        MivolorViewer1.StartAddingVertexes()

        If (acadEntity.ObjectName = "AcDbPolyline") Then
            Dim polyl As Autodesk.AutoCAD.Interop.Common.AcadLWPolyline
            polyl = acadEntity
            layername = polyl.Layer
            Dim coordinates As Double()
            coordinates = polyl.Coordinates

            Dim i As Integer
            ' Coordinates are flat X,Y pairs, so the loop steps by 2. For example, [0,0,10,0,10,5]
            ' yields the vertices (0,0), (10,0) and (10,5).
            For i = coordinates.GetLowerBound(0) To coordinates.GetUpperBound(0) Step 2
                Dim X As Double = coordinates(i)
                Dim Y As Double = coordinates(i + 1)
                MivolorViewer1.AddVertex(X, Y)
            Next
            MivolorViewer1.AddPolylineFromVertexes(layername, viewIndex, True, IsByLayer)
        ElseIf acadEntity.ObjectName = "AcDbLine" Then
            Dim line As Autodesk.AutoCAD.Interop.Common.AcadLine
            line = acadEntity
            layername = line.Layer
            MivolorViewer1.AddVertex(line.StartPoint(0), line.StartPoint(1))
            MivolorViewer1.AddVertex(line.EndPoint(0), line.EndPoint(1))
            MivolorViewer1.AddPolylineFromVertexes(layername, viewIndex, True, IsByLayer)
        ElseIf acadEntity.ObjectName = "AcDbPoint" Then
            Dim pt As Autodesk.AutoCAD.Interop.Common.AcadPoint
            pt = acadEntity
            layername = pt.Layer
            MivolorViewer1.AddVertex(pt.Coordinates(0), pt.Coordinates(1))
            MivolorViewer1.AddPointsFromVertexes(layername, viewIndex, True, IsByLayer)
        End If


        Exit Sub

err_:
        If Err.Number <> 0 Then Err.Raise(Err.Number, "AddVectorFeature", Err.Description)
    End Sub

    ''' <summary>
    ''' Builds one solid pen for the layer from its true colour and lineweight. Errors are
    ''' swallowed, so a failure leaves the layer with the style cleared in AddFeatures.
    ''' </summary>
    Private Sub SetLayerStyle(ByRef layer As Autodesk.AutoCAD.Interop.Common.AcadLayer, ByVal viewIndex As Integer)

        Dim B As Integer
        Dim G As Integer
        Dim R As Integer
        Dim Width As Integer


        On Error GoTo err_

        Dim layercolor As Autodesk.AutoCAD.Interop.Common.AcadAcCmColor
        layercolor = layer.TrueColor

        Dim LayerWidth As Autodesk.AutoCAD.Interop.Common.AcLineWeight
        LayerWidth = layer.Lineweight


        R = aColors.AcadColorToRed(layercolor)
        G = aColors.AcadColorToGreen(layercolor)
        B = aColors.AcadColorToBlue(layercolor)

        Width = LineWeightToWidth(LayerWidth)

        MivolorViewer1.AddPenInLayerStyle(layer.Name, viewIndex, True, R, G, B, 255, "Flat", 0, _
                                        "Solid", "Flat", "Flat", _
                                       "Miter", Width)


        Exit Sub

err_:
    End Sub

    ''' <summary>
    ''' Same pen construction as SetLayerStyle, but from the entity's own colour and lineweight, and
    ''' applied as a feature style. Errors are swallowed here too.
    ''' </summary>
    Private Sub SetFeatureStyle(ByRef elem As Autodesk.AutoCAD.Interop.Common.AcadEntity)

        Dim B As Integer
        Dim G As Integer
        Dim R As Integer
        Dim Width As Integer = 2


        On Error GoTo err_

        Dim layercolor As Autodesk.AutoCAD.Interop.Common.AcadAcCmColor
        layercolor = elem.TrueColor

        R = aColors.AcadColorToRed(layercolor)
        G = aColors.AcadColorToGreen(layercolor)
        B = aColors.AcadColorToBlue(layercolor)

        Dim LayerWidth As Autodesk.AutoCAD.Interop.Common.AcLineWeight
        LayerWidth = elem.Lineweight

        Width = LineWeightToWidth(LayerWidth)

        MivolorViewer1.AddPenInFeatureStyle(R, G, B, 255, "Flat", 0, _
                                        "Solid", "Flat", "Flat", _
                                       "Miter", Width)

        Exit Sub

err_:
    End Sub


    ''' <summary>
    ''' True only when both colour and lineweight follow the layer. A by-layer colour with an
    ''' explicit lineweight still counts as not by-layer.
    ''' </summary>
    Private Function IsByLayer(ByRef elem As Autodesk.AutoCAD.Interop.Common.AcadEntity) As Boolean
        Return ((elem.TrueColor.ColorMethod = Autodesk.AutoCAD.Interop.Common.AcColorMethod.acColorMethodByLayer) _
                And ((elem.Lineweight = Autodesk.AutoCAD.Interop.Common.ACAD_LWEIGHT.acLnWtByLayer)))
    End Function

    ''' <summary>
    ''' Maps AutoCAD lineweights in ascending order to viewer pen widths. For example, acLnWt025
    ''' gives 9, and width 19 is skipped between acLnWt090 and acLnWt100. Any value not listed, such
    ''' as by-layer or by-block, falls through to width 2.
    ''' </summary>
    Private Function LineWeightToWidth(ByVal LineWeight As Autodesk.AutoCAD.Interop.Common.AcLineWeight) As Integer
        Select Case LineWeight
            Case Autodesk.AutoCAD.Interop.Common.AcLineWeight.acLnWt000
                Return 2
            Case Autodesk.AutoCAD.Interop.Common.AcLineWeight.acLnWt005
                Return 3
            Case Autodesk.AutoCAD.Interop.Common.AcLineWeight.acLnWt009
                Return 4
            Case Autodesk.AutoCAD.Interop.Common.AcLineWeight.acLnWt013
                Return 5
            Case Autodesk.AutoCAD.Interop.Common.AcLineWeight.acLnWt015
                Return 6
            Case Autodesk.AutoCAD.Interop.Common.AcLineWeight.acLnWt018
                Return 7
            Case Autodesk.AutoCAD.Interop.Common.AcLineWeight.acLnWt020
                Return 8
            Case Autodesk.AutoCAD.Interop.Common.AcLineWeight.acLnWt025
                Return 9
            Case Autodesk.AutoCAD.Interop.Common.AcLineWeight.acLnWt030
                Return 10
            Case Autodesk.AutoCAD.Interop.Common.AcLineWeight.acLnWt035
                Return 11
            Case Autodesk.AutoCAD.Interop.Common.AcLineWeight.acLnWt040
                Return 12
            Case Autodesk.AutoCAD.Interop.Common.AcLineWeight.acLnWt050
                Return 13
            Case Autodesk.AutoCAD.Interop.Common.AcLineWeight.acLnWt053
                Return 14
            Case Autodesk.AutoCAD.Interop.Common.AcLineWeight.acLnWt060
                Return 15
            Case Autodesk.AutoCAD.Interop.Common.AcLineWeight.acLnWt070
                Return 16
            Case Autodesk.AutoCAD.Interop.Common.AcLineWeight.acLnWt080
                Return 17
            Case Autodesk.AutoCAD.Interop.Common.AcLineWeight.acLnWt090
                Return 18
            Case Autodesk.AutoCAD.Interop.Common.AcLineWeight.acLnWt100
                Return 20
            Case Autodesk.AutoCAD.Interop.Common.AcLineWeight.acLnWt106
                Return 21
            Case Autodesk.AutoCAD.Interop.Common.AcLineWeight.acLnWt120
                Return 22
            Case Autodesk.AutoCAD.Interop.Common.AcLineWeight.acLnWt140
                Return 23
            Case Autodesk.AutoCAD.Interop.Common.AcLineWeight.acLnWt158
                Return 24
            Case Autodesk.AutoCAD.Interop.Common.AcLineWeight.acLnWt200
                Return 25
            Case Autodesk.AutoCAD.Interop.Common.AcLineWeight.acLnWt211
                Return 26
        End Select
        Return 2
    End Function

#End Region

#Region "Excutes AutoCAD code"

    ''' <summary>
    ''' The attribute lets the Catch block also receive corrupted-state exceptions raised through
    ''' COM, so a broken session clears doc instead of ending the process.
    ''' </summary>
    <System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions> _
    Private Sub SetActiveDocument()
        Try
            If acadApp.Documents.Count > 0 Then
                ' An existing doc is kept as is. Switching to another drawing relies on the
                ' DocumentActivated handler to replace it.
                If doc Is Nothing Then
                    doc = acadApp.ActiveDocument
                End If
            Else
                doc = Nothing
            End If
        Catch ex As System.Exception
            doc = Nothing

        End Try
    End Sub

    ''' <summary>
    ''' Reads the editor of the MDI active document on every access, so prompts and messages go to
    ''' whichever drawing is active at that moment.
    ''' </summary>
    Private Shared ReadOnly Property AcadEditor() As Editor
        Get
            Return Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor
        End Get
    End Property
#End Region

End Class

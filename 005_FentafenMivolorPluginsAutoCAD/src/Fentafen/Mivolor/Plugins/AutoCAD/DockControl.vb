Imports System.Security.Permissions
Imports System.Runtime.InteropServices
Imports System.Runtime.ExceptionServices
Imports System.Windows.Forms
Imports System.Collections.Specialized

Imports AcApMgd = Autodesk.AutoCAD.ApplicationServices.Application
Imports AcDbMgd = Autodesk.AutoCAD.DatabaseServices
Imports AcadInterop = Autodesk.AutoCAD.Interop
Imports AcadInteropCommon = Autodesk.AutoCAD.Interop.Common
Imports Autodesk.AutoCAD.EditorInput


Namespace Fentafen.Mivolor.Plugins.AutoCAD

Public Class DockControl

    Private Shared ReadOnly Property AcadEditor() As Autodesk.AutoCAD.EditorInput.Editor
        Get
            Return AcApMgd.DocumentManager.MdiActiveDocument.Editor
        End Get
    End Property

    ''' <summary>
    ''' Five slots, one per viewer view. View n (1 to 5) is stored at index n - 1.
    ''' </summary>
    Private VisibleExtents(4) As Bound
    Private TotalExtents(4) As Bound
    ''' <summary>
    ''' -999 in both coordinates means no selected point. Form_Load sets this value.
    ''' </summary>
    Private selectedx As Double
    Private selectedy As Double
    Private table As String = ""
    Private selectionCount As Integer
    Private currentTextHeight As Double
    Private acadApp As AcadInterop.AcadApplication
    Private doc As AcadInterop.AcadDocument
    Private overlays As Boolean
    Private aColors As AcadColors
    Private layernames As OrderedDictionary

#Region " Initialization AcadUI Interface"

    Friend WithEvents MivolorViewer1 As Global.Fentafen.Mivolor.Controls.Ext.MultiMapFrame

    Public WithEvents DocEvents As AcadInterop.AcadDocument
#End Region

    ''' <summary>
    ''' Constructor.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        Me.InitializeComponent()

        ' The viewer is created here rather than in the designer, and it fills the whole control.
        Me.MivolorViewer1 = New Global.Fentafen.Mivolor.Controls.Ext.MultiMapFrame()
        Me.SuspendLayout()
        '
        'MivolorViewer1
        '
        Me.MivolorViewer1.Name = "MivolorViewer1"
        Me.MivolorViewer1.Dock = DockStyle.Fill
        Me.Controls.Add(Me.MivolorViewer1)
        Me.ResumeLayout(False)

        'Add any initialization after the InitializeComponent() call.
        ReLoadForm(False)

    End Sub

    ''' <summary>
    ''' Refresh form.
    ''' </summary>
    Public Sub ReLoadForm(ByVal addEvents As Boolean)

        Form_Load()

    End Sub

    ''' <summary>
    ''' Center viewer at current selected point.
    ''' </summary>
    Public Sub CenterViewer()

        On Error GoTo errorhandler

        SearchImage()

        Exit Sub

errorhandler:
        ' This one error code is ignored silently. Every other error is shown to the user.
        If Err.Number <> -2147352567 Then
            MessageBox.Show("Exception: CenterViewer " & Err.Number & ", " & Err.Description & ", " & Err.Source, Application.ProductName)
        End If
    End Sub

    ''' <summary>
    ''' Set document table information.
    ''' </summary>
    Public Sub SetTableInfo()

        On Error GoTo errorhandler

        ' Each entry is a save method followed by its sub-options. The first item comes back as
        ' tablename and the chosen option as fieldname. SaveMeasurement and AddDimension match
        ' these exact strings, so any text change here must be made there too.
        MivolorViewer1.RemoveAllTableInfo()
        MivolorViewer1.AddTableInfo("<Save as text>,<Save as text>")
        MivolorViewer1.AddTableInfo("<Save as dimension>,Linear dimension,Angular dimension")
        MivolorViewer1.AddTableInfo("<Save as attribute>,Area,Distance,Bearing,Elevation,Height,X,Y")
        ' For text and extrusion the only sub-option repeats the method name.
        MivolorViewer1.AddTableInfo("<Save as extrusion (only for heights)>,<Save as extrusion (only for heights)>")

        Exit Sub

errorhandler:
        If Err.Number <> 0 Then Err.Raise(Err.Number, "SetTableInfo", Err.Description)
    End Sub

    ''' <summary>
    ''' Eventhandler triggered when area measurement is done.
    ''' </summary>
    ''' <param name="measure">The area</param>
    ''' <param name="tablename">The selected table</param>
    ''' <param name="fieldname">The selected field</param>
    Private Sub buvEvents_AreaMeasured(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String) Handles MivolorViewer1.AreaMeasured

        On Error GoTo errorhandler

        SaveMeasurement(measure, tablename, fieldname)

        Exit Sub

errorhandler:
        MessageBox.Show("Exception: buvEvents_AreaMeasured " & Err.Number & ", " & Err.Description & ", " & Err.Source, Application.ProductName)
    End Sub

    ''' <summary>
    ''' Eventhandler triggered when bearing measurement is done.
    ''' </summary>
    ''' <param name="measure">The bearing</param>
    ''' <param name="tablename">The selected table</param>
    ''' <param name="fieldname">The selected field</param>
    Private Sub buvEvents_BearingMeasured(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String) Handles MivolorViewer1.BearingMeasured

        On Error GoTo errorhandler

        SaveMeasurement(measure, tablename, fieldname)

        Exit Sub

errorhandler:
        MessageBox.Show("Exception: buvEvents_BearingMeasured " & Err.Number & ", " & Err.Description & ", " & Err.Source, Application.ProductName)
    End Sub

    ''' <summary>
    ''' Eventhandler triggered when distance measurement is done.
    ''' </summary>
    ''' <param name="measure">The distance</param>
    ''' <param name="tablename">The selected table</param>
    ''' <param name="fieldname">The selected field</param>
    Private Sub buvEvents_DistanceMeasured(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String) Handles MivolorViewer1.DistanceMeasured

        On Error GoTo errorhandler

        SaveMeasurement(measure, tablename, fieldname)

        Exit Sub

errorhandler:
        MessageBox.Show("Exception: buvEvents_DistanceMeasured " & Err.Number & ", " & Err.Description & ", " & Err.Source, Application.ProductName)
    End Sub

    ''' <summary>
    ''' Eventhandler triggered when elevation measurement is done.
    ''' </summary>
    ''' <param name="measure">The elevation</param>
    ''' <param name="tablename">The selected table</param>
    ''' <param name="fieldname">The selected field</param>
    Private Sub buvEvents_ElevationMeasured(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String) Handles MivolorViewer1.ElevationMeasured

        On Error GoTo errorhandler

        SaveMeasurement(measure, tablename, fieldname)

        Exit Sub

errorhandler:
        MessageBox.Show("Exception: buvEvents_ElevationMeasured " & Err.Number & ", " & Err.Description & ", " & Err.Source, Application.ProductName)
    End Sub

    ''' <summary>
    ''' Eventhandler triggered when height measurement is done.
    ''' </summary>
    ''' <param name="measure">The height</param>
    ''' <param name="tablename">The selected table</param>
    ''' <param name="fieldname">The selected field</param>
    Private Sub buvEvents_HeightMeasured(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String) Handles MivolorViewer1.HeightMeasured

        On Error GoTo errorhandler

        SaveMeasurement(measure, tablename, fieldname)

        Exit Sub

errorhandler:
        MessageBox.Show("Exception: buvEvents_HeightMeasured " & Err.Number & ", " & Err.Description & ", " & Err.Source, Application.ProductName)
    End Sub

    ''' <summary>
    ''' Eventhandler triggered when X coordinate measurement is done.
    ''' </summary>
    ''' <param name="measure">The X coordinate</param>
    ''' <param name="tablename">The selected table</param>
    ''' <param name="fieldname">The selected field</param>
    Private Sub buvEvents_LocationXMeasured(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String) Handles MivolorViewer1.LocationXMeasured

        On Error GoTo errorhandler

        SaveMeasurement(measure, tablename, fieldname)

        Exit Sub

errorhandler:
        MessageBox.Show("Exception: buvEvents_LocationXMeasured " & Err.Number & ", " & Err.Description & ", " & Err.Source, Application.ProductName)
    End Sub

    ''' <summary>
    ''' Eventhandler triggered when Y coordinate measurement is done.
    ''' </summary>
    ''' <param name="measure">The Y coordinate</param>
    ''' <param name="tablename">The selected table</param>
    ''' <param name="fieldname">The selected field</param>
    Private Sub buvEvents_LocationYMeasured(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String) Handles MivolorViewer1.LocationYMeasured

        On Error GoTo errorhandler

        SaveMeasurement(measure, tablename, fieldname)

        Exit Sub

errorhandler:
        MessageBox.Show("Exception: buvEvents_LocationYMeasured " & Err.Number & ", " & Err.Description & ", " & Err.Source, Application.ProductName)
    End Sub

    ''' <summary>
    ''' Eventhandler triggered when the viewer layout has changed.
    ''' </summary>
    ''' <param name="layout_Renamed">The new layout</param>
    Private Sub buvEvents_LayoutChanged(ByVal layout_Renamed As String) Handles MivolorViewer1.LayoutChanged

        On Error GoTo errorhandler

        ' Extents are cleared before refilling, so a view that is no longer active does not keep
        ' drawing its old rectangle.
        InitializeAllBounds()

        UpdateAllBounds()
        RefreshMap()

        Dim discrete As Boolean

        ' Remove all layers from all views.
        MivolorViewer1.RemoveLayers(0, True, True, True)

        ' Add all layers with features to all views.
        If overlays Then

            InitLayerNames()
            GetLayerNames()

            ' Add layers to all views.
            AddLayers(0, False)

            ' Viewer views are numbered 1 to 5.
            For i As Integer = 1 To 5

                ' Add also the features.
                If MivolorViewer1.IsViewActive(i) Then

                    ' Add features.
                    AddFeatures(i, True)

                    ' If view is discrete, transform  the xy coordinates to screen coordinates 
                    ' and update style properties.
                    discrete = MivolorViewer1.GetViewType(i) = "DISCRETE"

                    For Each item As String In layernames.Values()
                        If discrete Then
                            ' Discrete view; transform features.
                            MivolorViewer1.TransformFeatures(item, i, True)
                        Else
                            ' Mosaic view; redraw layer.
                            MivolorViewer1.DrawLayer(item, i, True)
                        End If
                    Next

                    ' Repaint view.
                    MivolorViewer1.RepaintViewer(i)
                End If
            Next
        End If
        Exit Sub

errorhandler:
        MessageBox.Show("Exception: buvEvents_LayoutChanged " & Err.Number & ", " & Err.Description & ", " & Err.Source, Application.ProductName)
    End Sub

    ''' <summary>
    ''' Eventhandler which is triggered when the application mode changes.
    ''' </summary>
    ''' <param name="mode">The new mode</param>
    ''' <param name="viewIndex">The index of the view</param>
    Private Sub buvEvents_ModeChanged(ByVal mode As String, ByVal viewIndex As Integer) Handles MivolorViewer1.ModeChanged

        On Error GoTo errorhandler

        InitializeAllBounds()

        UpdateAllBounds()
        RefreshMap()
        Exit Sub

errorhandler:
        MessageBox.Show("Exception: buvEvents_ModeChanged " & Err.Number & ", " & Err.Description & ", " & Err.Source, Application.ProductName)
    End Sub

    ''' <summary>
    ''' Eventhandler which is triggered after a new oblique image is loaded.
    ''' </summary>
    ''' <param name="id">The id of the oblique image</param>
    ''' <param name="width">The width of the image in pixels</param>
    ''' <param name="height">The height of the image in pixels</param>
    ''' <param name="ULx">X coordinate of the upper left corner of the image</param>
    ''' <param name="ULy">Y coordinate of the upper left corner of the image</param>
    ''' <param name="URx">X coordinate of the upper right corner of the image</param>
    ''' <param name="URy">Y coordinate of the upper right corner of the image</param>
    ''' <param name="LLx">X coordinate of the lower left corner of the image</param>
    ''' <param name="LLy">Y coordinate of the lower left corner of the image</param>
    ''' <param name="LRx">X coordinate of the lower right corner of the image</param>
    ''' <param name="LRy">Y coordinate of the lower right corner of the image</param>
    ''' <param name="viewIndex">The index of the view</param>
    Private Sub buvEvents_ObliqueLoaded(ByVal id As String, ByVal width As Integer, ByVal height As Integer, ByVal ULx As Double, ByVal ULy As Double, ByVal URx As Double, ByVal URy As Double, ByVal LLx As Double, ByVal LLy As Double, ByVal LRx As Double, ByVal LRy As Double, ByVal viewIndex As Integer) Handles MivolorViewer1.ObliqueLoaded

        On Error GoTo errorhandler

        UpdateAllBounds()
        RefreshMap()

        ' Update active layers of the view if necessary.
        If overlays AndAlso (MivolorViewer1.IsViewActive(viewIndex) And MivolorViewer1.GetViewType(viewIndex) = "DISCRETE") Then

            ' Add the features again.
            AddFeatures(viewIndex, True)

            ' Transform the xy coordiantes to the viewers coordinate system and update style properties.
            For Each item As String In layernames.Values()
                MivolorViewer1.TransformFeatures(item, viewIndex, True)
            Next

            ' Repaint the view.
            MivolorViewer1.RepaintViewer(viewIndex)
        End If
        Exit Sub

errorhandler:
        MessageBox.Show("Exception: buvEvents_ObliqueLoaded " & Err.Number & ", " & Err.Description & ", " & Err.Source, Application.ProductName)
    End Sub

    ''' <summary>
    ''' Eventhandler triggered when the viewer overlay layer state changes.
    ''' </summary>
    ''' <param name="accept">The new value</param>
    Private Sub buvEvents_OverlaysPermissionChanged(ByVal accept As Boolean) Handles MivolorViewer1.OverlaysPermissionChanged

        On Error GoTo errorhandler

        overlays = accept

        Dim discrete As Boolean

        ' Layers are removed from all views whether overlays are being turned on or off. Turning
        ' them off therefore clears the imagery of drawing features.
        MivolorViewer1.RemoveLayers(0, True, True, True)

        ' Add all layers with features to all views.
        If overlays Then

            InitLayerNames()
            GetLayerNames()

            ' Add layers to all views.
            AddLayers(0, False)

            For i As Integer = 1 To 5

                ' Add also the features.
                If MivolorViewer1.IsViewActive(i) Then
                    ' Add features.
                    AddFeatures(i, True)

                    ' If view is discrete, transform  the xy coordinates to screen coordinates 
                    ' and update style properties.
                    discrete = MivolorViewer1.GetViewType(i) = "DISCRETE"

                    For Each item As String In layernames.Values()
                        If discrete Then
                            ' Discrete view; transform features.
                            MivolorViewer1.TransformFeatures(item, i, True)
                        Else
                            ' Mosaic view; redraw layer.
                            MivolorViewer1.DrawLayer(item, i, True)
                        End If
                    Next

                    ' Repaint view.
                    If discrete Then
                        MivolorViewer1.RedrawViewer(i)
                    Else
                        MivolorViewer1.RepaintViewer(i)
                    End If
                End If
            Next
        End If
        Exit Sub

errorhandler:
        MessageBox.Show("Exception: buvEvents_OverlaysPermissionChanged " & Err.Number & ", " & Err.Description & ", " & Err.Source, Application.ProductName)
    End Sub

    ''' <summary>
    ''' Eventhandler triggered when the coordinates of the selected point are changed.
    ''' </summary>
    ''' <param name="X">The X coordinate of the selected point</param>
    ''' <param name="Y">The Y coordinate of the selected point</param>
    Private Sub buvEvents_SelectedPointChanged(ByVal X As Double, ByVal Y As Double) Handles MivolorViewer1.SelectedPointChanged

        On Error GoTo errorhandler

        ' The map is redrawn only when the point actually moved.
        If Not selectedx = X Or Not selectedy = Y Then
            selectedx = X
            selectedy = Y
            RefreshMap()
        End If

        Exit Sub
errorhandler:
        MessageBox.Show("Exception: buvEvents_SelectedPointChanged " & Err.Number & ", " & Err.Description & ", " & Err.Source, Application.ProductName)
    End Sub

    ''' <summary>
    ''' Eventhandler triggered when the view in the viewer has moved / zoomed.
    ''' </summary>
    ''' <param name="ULx">The X coordinate of the upper left corner of the total area</param>
    ''' <param name="ULy">The Y coordinate of the upper left corner of the total area</param>
    ''' <param name="URx">The X coordinate of the upper right corner of the total area</param>
    ''' <param name="URy">The Y coordinate of the upper right corner of the total area</param>
    ''' <param name="LRx">The X coordinate of the lower right corner of the total area</param>
    ''' <param name="LRy">The Y coordinate of the lower right corner of the total area</param>
    ''' <param name="LLx">The X coordinate of the lower left corner of the total area</param>
    ''' <param name="LLy">The Y coordinate of the lower left corner of the total area</param>
    ''' <param name="X">The X coordinate of the map coordinate which is in the centre of the current zoom bounds</param>
    ''' <param name="Y">The Y coordinate of the map coordinate which is in the centre of the current zoom bounds</param>
    ''' <param name="viewIndex">The index of the view</param>
    Private Sub buvEvents_ExtentChanged(ByVal ULx As Double, ByVal ULy As Double, ByVal URx As Double, ByVal URy As Double, ByVal LRx As Double, ByVal LRy As Double, ByVal LLx As Double, ByVal LLy As Double, ByVal X As Double, ByVal Y As Double, ByVal viewIndex As Integer) Handles MivolorViewer1.ExtentChanged

        Dim point(2) As Double
        Dim height As Double

        Try
            UpdateAllBounds()
            ' The selected point follows the centre of the synchronized view. It is stored before
            ' the redraw, so the point is drawn where it now is.
            Dim follow As Boolean = MivolorViewer1.CenterMapAtView AndAlso MivolorViewer1.IsViewSynchronized(viewIndex)
            If follow Then
                selectedx = X
                selectedy = Y
            End If
            ' A failure while drawing the extents is ignored, so recentering the drawing and
            ' refreshing the overlays still run.
            Try
                RefreshMap()
            Catch
                ' Do nothing
            End Try

            ' Center on current selected point if necessary.

            If follow Then
                SetActiveDocument()
                If doc IsNot Nothing Then
                    point(0) = X
                    point(1) = Y
                    point(2) = 0
                    ' Reading VIEWSIZE keeps the current zoom height, so the drawing is only
                    ' recentred, not rezoomed.
                    height = doc.GetVariable("VIEWSIZE")
                    doc.Application.ZoomCenter(point, height)
                End If
            End If

            ' Update active layers of the view if necessary.
            If overlays Then
                For i As Integer = 1 To 5

                    ' Only mosaic views are rebuilt on a pan or zoom. Discrete views are rebuilt
                    ' when a new oblique image loads.
                    If MivolorViewer1.IsViewActive(i) And MivolorViewer1.GetViewType(i) = "MOSAIC" Then

                        ' Add the features again.
                        AddFeatures(i, True)

                        For Each item As String In layernames.Values()
                            MivolorViewer1.DrawLayer(item, i, True)
                        Next

                        ' Repaint the view.
                        MivolorViewer1.RepaintViewer(i)
                    End If
                Next
            End If
        Catch ex As Exception
            ' Errors with this code are not shown. All others are reported.
            If Err.Number <> -2145386301 Then
                MessageBox.Show("Exception: buvEvents_ExtentChanged " & Err.Number & ", " & Err.Description & ", " & Err.Source, Application.ProductName)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Eventhandler triggered when the reload overlay button is pressed.
    ''' </summary>
    Private Sub buvEvents_ReloadOverlaysClicked() Handles MivolorViewer1.ReloadOverlaysClicked

        On Error GoTo errorhandler

        Dim discrete As Boolean
        ' When overlays are off, this exits before removing anything.
        If Not overlays Then Exit Sub

        ' Remove all layers from all views.
        MivolorViewer1.RemoveLayers(0, True, True, True)

        ' Add all layers with features to all views.
        InitLayerNames()
        GetLayerNames()

        ' Add layers to all views.
        AddLayers(0, False)

        For i As Integer = 1 To 5
            If MivolorViewer1.IsViewActive(i) Then

                ' Add also the features.
                ' Add features.
                AddFeatures(i, True)

                ' If view is discrete, transform  the xy coordinates to screen coordinates 
                ' and update style properties.
                discrete = MivolorViewer1.GetViewType(i) = "DISCRETE"

                For Each item As String In layernames.Values()
                    If discrete Then
                        ' Discrete view; transform features.
                        MivolorViewer1.TransformFeatures(item, i, True)
                    Else
                        ' Mosaic view; redraw layer.
                        MivolorViewer1.DrawLayer(item, i, True)
                    End If
                Next

                ' Repaint view.
                If discrete Then
                    MivolorViewer1.RedrawViewer(i)
                Else
                    MivolorViewer1.RepaintViewer(i)
                End If
            End If
        Next
        Exit Sub

errorhandler:
        MessageBox.Show("Exception: buvEvents_ReloadOverlaysClicked " & Err.Number & ", " & Err.Description & ", " & Err.Source, Application.ProductName)
    End Sub

#Region " Handle Extents"
    ''' <summary>
    ''' Initialize extent array for all views.
    ''' </summary>
    Private Sub InitializeAllBounds()

        On Error GoTo errorhandler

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
errorhandler:
        If Err.Number <> 0 Then Err.Raise(Err.Number, "InitializeAllBounds", Err.Description)
    End Sub

    ''' <summary>
    ''' Update the extents for all views.
    ''' </summary>
    Private Sub UpdateAllBounds()

        On Error GoTo errorhandler

        For i As Integer = 1 To 5
            If MivolorViewer1.IsViewActive(i) Then
                ' Only active views are refreshed. Slots of inactive views keep whatever they
                ' held, which is why layout and mode changes clear them first.
                ExtentChanged(MivolorViewer1.GetTotalULx(i), MivolorViewer1.GetTotalULy(i), MivolorViewer1.GetTotalURx(i), MivolorViewer1.GetTotalURy(i), MivolorViewer1.GetTotalLRx(i), MivolorViewer1.GetTotalLRy(i), MivolorViewer1.GetTotalLLx(i), MivolorViewer1.GetTotalLLy(i), TotalExtents, i)
                ExtentChanged(MivolorViewer1.GetVisibleULx(i), MivolorViewer1.GetVisibleULy(i), MivolorViewer1.GetVisibleURx(i), MivolorViewer1.GetVisibleURy(i), MivolorViewer1.GetVisibleLRx(i), MivolorViewer1.GetVisibleLRy(i), MivolorViewer1.GetVisibleLLx(i), MivolorViewer1.GetVisibleLLy(i), VisibleExtents, i)
            End If
        Next

        Exit Sub
errorhandler:
        If Err.Number <> 0 Then Err.Raise(Err.Number, "UpdateAllBounds", Err.Description)
    End Sub

    ''' <summary>
    ''' Handles the extent of a view.
    ''' </summary>
    ''' <param name="ULx">The X coordinate of the upper left corner of the total area</param>
    ''' <param name="ULy">The Y coordinate of the upper left corner of the total area</param>
    ''' <param name="URx">The X coordinate of the upper right corner of the total area</param>
    ''' <param name="URy">The Y coordinate of the upper right corner of the total area</param>
    ''' <param name="LRx">The X coordinate of the lower right corner of the total area</param>
    ''' <param name="LRy">The Y coordinate of the lower right corner of the total area</param>
    ''' <param name="LLx">The X coordinate of the lower left corner of the total area</param>
    ''' <param name="LLy">The Y coordinate of the lower left corner of the total area</param>
    ''' <param name="bounds">The bounds.</param>
    ''' <param name="viewIndex">The view index.</param>
    Private Sub ExtentChanged(ByVal ULx As Double, ByVal ULy As Double, ByVal URx As Double, ByVal URy As Double, ByVal LRx As Double, ByVal LRy As Double, ByVal LLx As Double, ByVal LLy As Double, ByRef bounds() As Bound, ByVal viewIndex As Integer)

        On Error GoTo errorhandler

        Dim bound As New Bound()
        bound.SetValues(ULx, ULy, URx, URy, LRx, LRy, LLx, LLy)
        ' viewIndex is 1-based, so view 3 is stored in slot 2.
        bounds(viewIndex - 1) = bound

        Exit Sub
errorhandler:
        If Err.Number <> 0 Then Err.Raise(Err.Number, "ExtentChanged", Err.Description)
    End Sub

    ''' <summary>
    ''' Refreshes the map with the visible and total extents.
    ''' </summary>
    Private Sub RefreshMap()

        On Error GoTo errorhandler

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

        ' The selected point is shown whenever either extent layer is shown, and removed only when
        ' both are hidden.
        If MivolorViewer1.ShowVisibleExtents Or MivolorViewer1.ShowTotalExtents Then
            RefreshLayer("FentafenMivoLorSelectedPoint")
        Else
            DeleteLayer("FentafenMivoLorSelectedPoint")
        End If
        Exit Sub

errorhandler:
        If Err.Number <> 0 Then Err.Raise(Err.Number, "RefreshMap", Err.Description)
    End Sub

#End Region

    Private Sub DocEvents_BeginDocClose(ByRef Cancel As Boolean) Handles DocEvents.BeginDocClose
        DocEvents = Nothing
    End Sub

    Private Sub DocEvents_EndCommand(ByVal CommandName As String) Handles DocEvents.EndCommand

        On Error GoTo errorhandler

        SetActiveDocument()

        ' Only the ZOOM and PAN commands move the viewer, and only when the viewer follows the
        ' map.
        If Not doc Is Nothing And MivolorViewer1.CenterViewAtMap And (CommandName = "ZOOM" Or CommandName = "PAN") Then
            Dim cc As Object
            ' VIEWCTR comes back as an array: index 0 is x and index 1 is y.
            cc = doc.GetVariable("VIEWCTR")

            ' The viewer is moved only when IsNearToLastCoord reports that the new centre is not
            ' within 30 of its last coordinate.
            If Not MivolorViewer1.IsNearToLastCoord(cc.GetValue(0), cc.GetValue(1), 30) Then

                MivolorViewer1.GoToCoord(cc.GetValue(0), cc.GetValue(1))

            End If
        End If
        Exit Sub

' Errors here are ignored, so a failed command sync never interrupts the user.
errorhandler:

    End Sub

#Region " Document Handlers"

#Region " Test for Active / Non-Active Documents - AutoCAD 2006 and prior "
    'AutoCAD versions prior to 2007 are unable to consistently keep track of documents.
    'As such, testing for a null document reference object will result in a fatal error.
    'In AutoCAD 2006 and prior, it's important to use the SetActiveDocument() procedure
    'to ensure the document reference is set and valid before using.  The errorhandler
    'routine is designed to handle the error.

    <HandleProcessCorruptedStateExceptions()> _
    Private Sub SetActiveDocument()
        ' The attribute lets this Catch also receive corrupted-state exceptions such as access
        ' violations. .NET 4 would otherwise not deliver those to a Catch block.
        Try
            If acadApp.Documents.Count > 0 Then 'True if a document exists

                ' An existing reference is kept as it is. Switching to another drawing relies on
                ' ActivatedDocumentChanged or OnDocumentDestroyed replacing or clearing doc.
                If doc Is Nothing Then
                    doc = acadApp.ActiveDocument
                End If
            Else
                doc = Nothing
            End If

        Catch ex As Exception
            doc = Nothing
        End Try
    End Sub
#End Region


    'This event is triggered when the user switches the active document.
    'Reset the doc object to indicate the new active document.
    Private Sub ActivatedDocumentChanged(ByVal sender As Object, ByVal e As Autodesk.AutoCAD.ApplicationServices.DocumentCollectionEventArgs)
        ' This replaces doc unconditionally. It is the only place, other than startup, where a new
        ' active document becomes the one SetActiveDocument keeps.
        Try
            doc = acadApp.ActiveDocument
            DocEvents = acadApp.ActiveDocument
        Catch
            'Last document is being closed.
            'Make sure the reference isn't available anymore.
            doc = Nothing
        End Try
    End Sub

    'This event is triggered when the user closes the active document.
    Private Sub OnDocumentDestroyed(ByVal sender As Object, ByVal e As Autodesk.AutoCAD.ApplicationServices.DocumentDestroyedEventArgs)
        doc = Nothing
    End Sub

#End Region

    Private Sub RefreshLayer(ByRef layername As String)

        On Error GoTo errorhandler

        Dim ext As Bound
        Dim layer As AcadInteropCommon.AcadLayer

        ' Set active AutoCAD document.
        SetActiveDocument()

        If doc Is Nothing Then
            Exit Sub
        End If

        ' Check if layer must be created or not.
        layer = FindLayer(layername)
        ' A plug-in layer that exists but is turned off is left untouched. Its old entities stay,
        ' and nothing is redrawn until it is turned on again.
        If Not layer Is Nothing AndAlso Not layer.LayerOn Then
            Exit Sub
        End If

        ' Entities already on the layer are removed next, so each refresh redraws the extents
        ' rather than adding copies.
        If layer Is Nothing Then
            ' Add the layer.
            AddLayer(layername)
        End If

        ' Delete all entities on the layer.
        DeleteAll(layername)

        Dim point(2) As Double
        Dim pline1 As AcadInteropCommon.AcadLWPolyline
        Dim pointitem As AcadInteropCommon.AcadPoint

        ' Draw layer extents.
        Select Case layername

            Case "FentafenMivoLorVisibleExtent"
                For i As Integer = 1 To 5
                    ' Slots cleared by InitializeAllBounds are Nothing, and views that were never
                    ' filled are not initialized. Both are skipped.
                    If Not VisibleExtents(i - 1) Is Nothing Then
                        ext = VisibleExtents(i - 1)
                        If ext.initialized Then
                            pline1 = ext.AsPolyline(doc, layername)
                        End If
                    End If
                Next

            Case "FentafenMivoLorTotalExtent"
                For i As Integer = 1 To 5
                    If Not TotalExtents(i - 1) Is Nothing Then
                        ext = TotalExtents(i - 1)
                        If ext.initialized Then
                            pline1 = ext.AsPolyline(doc, layername)
                        End If
                    End If
                Next

            Case "FentafenMivoLorSelectedPoint"
                ' -999 marks "no point selected", so nothing is drawn until a point arrives. A
                ' real coordinate of exactly -999 is treated the same way.
                If Not (selectedx = -999) And Not (selectedy = -999) Then
                    point(0) = selectedx
                    point(1) = selectedy
                    point(2) = 0
                    pointitem = doc.ModelSpace.AddPoint(point)
                    pointitem.Layer = layername
                    ' PDMODE and PDSIZE are drawing-wide system variables. This changes how every
                    ' point entity in the document is displayed, not only the selected point.
                    doc.SetVariable("PDMODE", 2)
                    doc.SetVariable("PDSIZE", 0)
                End If

        End Select

        Exit Sub
errorhandler:
        If Err.Number <> 0 Then Err.Raise(Err.Number, "RefreshLayer: " & Err.Source, Err.Description)
    End Sub

    Public Sub AddLayer(ByRef layername As String)

        On Error GoTo errorhandler

        Dim layer As AcadInteropCommon.AcadLayer

        ' Set active AutoCAD document.
        SetActiveDocument()

        If doc Is Nothing Then
            Exit Sub
        End If

        layer = doc.Layers.Add(layername)

        Select Case layername

            Case "FentafenMivoLorVisibleExtent"
                layer.color = AcadInteropCommon.AcColor.acRed

            Case "FentafenMivoLorTotalExtent"
                layer.color = AcadInteropCommon.AcColor.acBlue

            Case "FentafenMivoLorSelectedPoint"
                layer.color = AcadInteropCommon.AcColor.acRed

        End Select

        Exit Sub
errorhandler:
        If Err.Number <> 0 Then Err.Raise(Err.Number, "AddLayer", Err.Description)
    End Sub

    Public Function FindLayer(ByRef layername As String) As AcadInteropCommon.AcadLayer

        On Error GoTo errorhandler

        FindLayer = Nothing

        ' Set active AutoCAD document.
        SetActiveDocument()

        If doc Is Nothing Then
            Return FindLayer
        End If

        ' Search for name.
        For i As Integer = 0 To doc.Layers.Count - 1
            ' Layer names are compared case-insensitively, and the first match is returned.
            ' Nothing is returned when there is no document or no match.
            If doc.Layers.Item(i).Name.ToUpper() = layername.ToUpper() Then
                Return doc.Layers.Item(i)
            End If
        Next i

        Exit Function
errorhandler:
        If Err.Number <> 0 Then Err.Raise(Err.Number, "FindLayer", Err.Description)
    End Function


    Public Sub DeleteAll(ByRef layername As String)

        On Error GoTo errorhandler

        Dim entity As AcadInteropCommon.AcadEntity

        ' Set active AutoCAD document.
        SetActiveDocument()

        If doc Is Nothing Then
            Exit Sub
        End If

        For Each entity In doc.ModelSpace
            If entity.Layer.ToUpper() = layername.ToUpper() Then
                entity.Delete()
            End If
        Next

        Exit Sub
errorhandler:
        If Err.Number <> 0 Then Err.Raise(Err.Number, "DeleteAll", Err.Description)
    End Sub

    Public Sub DeleteLayer(ByRef layername As String)

        On Error GoTo errorhandler

        ' Set active AutoCAD document.
        SetActiveDocument()

        If doc Is Nothing Then
            Exit Sub
        End If

        ' Delete layer.
        For i As Integer = 0 To doc.Layers.Count - 1
            If doc.Layers.Item(i).Name.ToUpper() = layername.ToUpper() Then
                ' Entities go first because AutoCAD refuses to delete a layer that objects still
                ' reference.
                DeleteAll(layername)

                doc.Layers.Item(i).Delete()
                Exit For
            End If
        Next i
        Exit Sub

errorhandler:
        If Err.Number <> 0 Then Err.Raise(Err.Number, "DeleteLayer", Err.Description)

    End Sub

#Region "Handle measuring"

    ''' <summary>
    ''' Save the measurement in the map.
    ''' </summary>
    ''' <param name="measure">The measurement.</param>
    ''' <param name="tablename">The tablename.</param>
    ''' <param name="fieldname">The fieldname.</param>
    ''' <remarks></remarks>
    Private Sub SaveMeasurement(ByVal measure As Double, ByVal tablename As String, ByVal fieldname As String)

        On Error GoTo errorhandler

        ' A field of "<None>" means the measurement is not saved and no dialog is shown.
        If fieldname = "<None>" Then
            Exit Sub
        End If

        ' Nothing is saved unless the user answers Yes.
        Dim answer As DialogResult = MessageBox.Show("Saving measuring " & measure & " using method " & tablename & " and sub-option " & fieldname, "FentafenMIVOLOR", MessageBoxButtons.YesNo)

        Dim input As String = ""

        If answer = DialogResult.Yes Then

            ' Set the default text to 0 for extruded entities.
            input = 0

            If tablename <> "<Save as extrusion (only for heights)>" Then
                ' Generate a dialog in which a user can enter a text height.
                input = InputBox("Default text height in map units:", "FentafenMIVOLOR", "10")
            End If

            Select Case tablename

                Case "<Save as text>"
                    AddText(measure, CDbl(input))

                Case "<Save as dimension>"
                    AddDimension(measure, fieldname, CDbl(input))

                Case "<Save as attribute>"
                    AddAttribute(measure, fieldname, CDbl(input))

                Case "<Save as extrusion (only for heights)>"
                    ExtrudeEntity(measure)
            End Select
        End If
        Exit Sub

errorhandler:
        If Err.Number <> 0 Then Err.Raise(Err.Number, "SaveMeasurement", Err.Description)
    End Sub

    ''' <summary>
    ''' Add text element at selected point
    ''' </summary>
    ''' <param name="measure">The text</param>
    ''' <param name="height">The height of the text</param>
    ''' <remarks></remarks>
    Private Sub AddText(ByVal measure As Double, ByVal height As Double)

        On Error GoTo errorhandler

        Dim point As Object
        Dim item As AcadInteropCommon.AcadText

        ' Set active AutoCAD document.
        SetActiveDocument()

        If doc Is Nothing Then
            Exit Sub
        End If

        point = doc.Utility.GetPoint(, "Enter a point for text position: ")

        ' CStr writes the measurement at full precision in the current culture's format, with no
        ' rounding.
        item = doc.ModelSpace.AddText(CStr(measure), point, height)
        item.Update()
        Exit Sub

errorhandler:
        If Err.Number <> 0 Then Err.Raise(Err.Number, "AddText", Err.Description)
    End Sub

    ''' <summary>
    ''' Add dimension element at selected point
    ''' </summary>
    ''' <param name="measure">The measurement</param>
    ''' <param name="fieldname">The selected fieldname</param>
    ''' <param name="height">The height of the text</param>
    ''' <remarks></remarks>
    Private Sub AddDimension(ByVal measure As Double, ByVal fieldname As String, ByVal height As Double)

        On Error GoTo errorhandler

        Dim point As Object
        Dim dimalign As AcadInteropCommon.AcadDimAligned
        Dim point1 As Object
        Dim point2 As Object
        Dim point3 As Object
        Dim dimangular As AcadInteropCommon.AcadDimAngular

        ' Set active AutoCAD document.
        SetActiveDocument()

        If doc Is Nothing Then
            Exit Sub
        End If

        Select Case fieldname
            Case "Linear dimension"
                point1 = doc.Utility.GetPoint(, "Enter a point for dimension fisrt point: ")
                point2 = doc.Utility.GetPoint(, "Enter a point for dimension second point: ")
                point3 = doc.Utility.GetPoint(, "Enter a point for dimension position: ")

                dimalign = doc.ModelSpace.AddDimAligned(point1, point2, point3)
                ' TextOverride shows the measured value instead of the distance between the picked
                ' points, so the drawn geometry need not match the number.
                dimalign.TextOverride = CStr(measure)
                dimalign.TextHeight = height
                ' An arrowhead size of 0 draws the dimension without arrows.
                dimalign.ArrowheadSize = 0
                dimalign.Update()

            Case "Angular dimension"
                point1 = doc.Utility.GetPoint(, "Enter a point for angular vertex: ")
                point2 = doc.Utility.GetPoint(, "Enter a point for first reference point: ")
                point3 = doc.Utility.GetPoint(, "Enter a point for second reference point: ")

                point = doc.Utility.GetPoint(, "Enter a point for dimension position: ")

                dimangular = doc.ModelSpace.AddDimAngular(point1, point2, point3, point)
                dimangular.TextOverride = CStr(measure)
                dimangular.TextHeight = height
                dimangular.ArrowheadSize = 0
                dimangular.Update()
        End Select
        Exit Sub

errorhandler:
        If Err.Number <> 0 Then Err.Raise(Err.Number, "AddDimension", Err.Description)
    End Sub

    ''' <summary>
    ''' Add attribute block at selected point.
    ''' </summary>
    ''' <param name="measure">The measurement</param>
    ''' <param name="fieldname">The selected fieldname</param>
    ''' <param name="height">The height of the measurement</param>
    ''' <remarks></remarks>
    Private Sub AddAttribute(ByVal measure As Double, ByVal fieldname As String, ByVal height As Double)

        On Error GoTo errorhandler

        Dim point As Object
        Dim attdef As AcadInteropCommon.AcadAttribute
        Dim newblock As AcadInteropCommon.AcadBlock = Nothing
        Dim attblock As AcadInteropCommon.AcadBlockReference
        Dim pnt(2) As Double
        Dim blockfound As Boolean
        Dim attmode As AcadInteropCommon.AcAttributeMode

        Dim prompt As String = ""

        ' Set active AutoCAD document.
        SetActiveDocument()

        If doc Is Nothing Then
            Exit Sub
        End If

        ' The block's base point is the origin, and the attribute is placed at that same point. An
        ' unscaled, unrotated insert therefore puts the attribute text exactly at the picked
        ' point.
        pnt(0) = 0
        pnt(1) = 0
        pnt(2) = 0

        blockfound = False
        For i As Integer = 0 To doc.Blocks.Count - 1
            newblock = doc.Blocks.Item(i)
            If newblock.Name = fieldname Then
                ' A block left without its attribute definition, as a cancelled pick leaves it, is
                ' given one below.
                For Each entity As Object In newblock
                    If TypeOf entity Is AcadInteropCommon.AcadAttribute Then blockfound = True
                Next
                Exit For
            End If
        Next i

        ' The block and its attribute tag are both named after the sub-option, for example "Area".
        If Not blockfound Then newblock = doc.Blocks.Add(pnt, fieldname)

        attmode = AcadInteropCommon.AcAttributeMode.acAttributeModeNormal
        prompt = ""
        point = doc.Utility.GetPoint(, "Enter a point for block with attribute: ")
        If Not blockfound AndAlso Not (newblock Is Nothing) Then
            attdef = newblock.AddAttribute(height, attmode, prompt, pnt, fieldname, CStr(measure))
        End If

        attblock = doc.ModelSpace.InsertBlock(point, fieldname, 1, 1, 1, 0)
        For Each attref As AcadInteropCommon.AcadAttributeReference In attblock.GetAttributes()
            attref.TextString = CStr(measure)
            attref.Height = height
        Next

        Exit Sub

errorhandler:
        If Err.Number <> 0 Then Err.Raise(Err.Number, "AddAttribute", Err.Description)
    End Sub

    ''' <summary>
    ''' Extrude the selected entity.
    ''' </summary>
    ''' <param name="measure">The height</param>
    ''' <remarks></remarks>
    Private Sub ExtrudeEntity(ByVal measure As Double)

        On Error GoTo errorhandler

        Dim entity As AcadInteropCommon.AcadEntity
        Dim region As AcadInteropCommon.AcadRegion
        Dim coll As AcadInterop.AcadSelectionSet
        Dim extentity As AcadInteropCommon.Acad3DSolid

        ' Set active AutoCAD document.
        SetActiveDocument()

        If doc Is Nothing Then Exit Sub

        'Selecting entity
        coll = doc.SelectionSets.Add("Fentafen" & CStr(Date.Now))
        coll.SelectOnScreen()

        If coll.Count = 0 Then
            coll.Delete()
            Exit Sub
        End If

        ' Selection set items are numbered from 0.
        For i As Integer = 0 To coll.Count - 1
            entity = coll.Item(i)

            ' Only regions are extruded. Any other selected object is ignored.
            If entity.ObjectName = "AcDbRegion" Then
                region = entity
                ' A taper angle of 0 gives straight vertical sides, and measure is the extrusion
                ' height.
                extentity = doc.ModelSpace.AddExtrudedSolid(region, measure, 0)
            End If

        Next

        coll.Delete()
        Exit Sub

errorhandler:
        If Not coll Is Nothing Then coll.Delete()
        If Err.Number <> 0 Then Err.Raise(Err.Number, "ExtrudeEntity", Err.Description)
    End Sub

#End Region

#Region " Handle overlay layers "

    Private Sub InitLayerNames()
        ' Replaces the list rather than clearing it. layernames stays Nothing until overlays are
        ' first turned on, and every loop over it is guarded by overlays.
        layernames = New OrderedDictionary()
    End Sub

    Private Sub GetLayerNames()

        On Error GoTo errorhandler

        Dim name As String = ""

        ' Set active AutoCAD document.
        SetActiveDocument()

        If doc Is Nothing Then
            Exit Sub
        End If

        If MivolorViewer1 Is Nothing Then
            Exit Sub
        End If

        For Each layer As AcadInteropCommon.AcadLayer In doc.Layers

            name = layer.Name

            ' Add name if layer is turned on.
            If Not name.ToUpper() = "FentafenMivoLorVisibleExtent".ToUpper() And Not name.ToUpper() = "FentafenMivoLorTotalExtent".ToUpper() And Not name.ToUpper() = "FentafenMivoLorSelectedPoint".ToUpper() And layer.LayerOn Then
                ' Each key is a fresh GUID, so a name is never rejected as a duplicate key. Only
                ' the values, read in order or by position, are used.
                layernames.Add(Guid.NewGuid().ToString(), name)
            End If
        Next layer

        Exit Sub
errorhandler:
        If Err.Number <> 0 Then Err.Raise(Err.Number, "GetLayerNames", Err.Description)
    End Sub

    Private Sub AddLayers(ByVal viewIndex As Integer, ByVal activeViews As Boolean)

        On Error GoTo errorhandler

        ' Walks the names from last to first. Item with an Integer indexes by position, so i - 1
        ' runs from Count - 1 down to 0.
        For i As Integer = layernames.Count To 1 Step -1
            MivolorViewer1.AddVectorLayer(layernames.Item(i - 1), viewIndex, activeViews, False, False)
        Next
        Exit Sub

errorhandler:
        If Err.Number <> 0 Then Err.Raise(Err.Number, "AddLayers", Err.Description)
    End Sub


    Private Function GetLayerByName(ByVal name As String) As AcadInteropCommon.AcadLayer

        On Error GoTo errorhandler

        GetLayerByName = Nothing

        Dim lname As String = ""

        ' Set active AutoCAD document.
        SetActiveDocument()

        If doc Is Nothing Then
            Exit Function
        End If

        For Each layer As AcadInteropCommon.AcadLayer In doc.Layers

            lname = layer.Name
            If lname.ToUpper() = name.ToUpper() Then Return layer
        Next layer

        Return Nothing
' Errors end the function and return Nothing, which AddFeatures treats as "no such layer".
errorhandler:

    End Function

    Private Sub AddFeatures(ByVal viewIndex As Integer, ByVal removePrevious As Boolean)

        On Error GoTo errorhandler

        Dim byLayer As Boolean
        Dim layer As AcadInteropCommon.AcadLayer
        Dim x1 As Double
        Dim y1 As Double
        Dim x2 As Double
        Dim y2 As Double
        Dim mode As AcadInteropCommon.AcSelect
        Dim num As Integer
        ' Twelve doubles hold four corners as x, y, z. Every z is 0.
        Dim drawable3() As Double = New Double(11) {}

        For Each name As String In layernames.Values

            ' Remove old features.
            If removePrevious Then
                ' Remove old features.
                MivolorViewer1.RemoveAllFeatures(name, viewIndex, True)
            End If

            ' Define layerstyle of each feature.
            layer = GetLayerByName(name)
            ' The style is reset before the pen is added again, so repeated reloads do not stack
            ' pens. A layer name no longer in the drawing keeps its old style.
            If Not layer Is Nothing Then
                ' Clear the style.
                MivolorViewer1.ClearSymbolsInLayerStyle(name, 0, False)
                MivolorViewer1.ClearPensInLayerStyle(name, 0, False)
                MivolorViewer1.ClearBrushesInLayerStyle(name, 0, False)

                ' Set the style.
                SetLayerStyle(layer, viewIndex)
            End If
        Next

        Dim ss3 As AcadInterop.AcadSelectionSet
        Dim entity2 As AcadInteropCommon.AcadEntity
        num = 0

        ' Set active AutoCAD document.
        SetActiveDocument()

        ' The layer styles above are set even when no document is open. Only the feature selection
        ' is skipped.
        If doc Is Nothing Then
            Exit Sub
        End If

        'Selecting entity

        ss3 = doc.SelectionSets.Add("Fentafen" & CStr(Date.Now))

        ' crossing polygon selection
        mode = AcadInteropCommon.AcSelect.acSelectionSetCrossingPolygon

        ' upper points
        x1 = MivolorViewer1.GetTotalULx(viewIndex)
        y1 = MivolorViewer1.GetTotalULy(viewIndex)
        x2 = MivolorViewer1.GetTotalURx(viewIndex)
        y2 = MivolorViewer1.GetTotalURy(viewIndex)

        ' lower points
        Dim x11 As Double
        Dim y11 As Double
        Dim x12 As Double
        Dim y12 As Double

        x11 = MivolorViewer1.GetTotalLLx(viewIndex)
        y11 = MivolorViewer1.GetTotalLLy(viewIndex)
        x12 = MivolorViewer1.GetTotalLRx(viewIndex)
        y12 = MivolorViewer1.GetTotalLRy(viewIndex)

        ' Corners go in the order UL, UR, LR, LL, so the polygon runs round the edge. Swapping the
        ' last two would make a self-crossing bow-tie and select the wrong area.
        drawable3(0) = x1
        drawable3(1) = y1
        drawable3(2) = 0

        drawable3(3) = x2
        drawable3(4) = y2
        drawable3(5) = 0


        drawable3(6) = x12
        drawable3(7) = y12
        drawable3(8) = 0

        drawable3(9) = x11
        drawable3(10) = y11
        drawable3(11) = 0

        ' A crossing polygon selects entities that lie inside or cross the view's total extent,
        ' not only those fully inside it.
        ss3.SelectByPolygon(mode, drawable3)

        For Each entity2 In ss3

            ' Set style of the feature.
            byLayer = IsByLayer(entity2)
            ' Entities that are not fully ByLayer get their pen set just before the feature is
            ' added.
            If Not byLayer Then
                SetFeatureStyle(entity2)
            End If

            ' Add the vector feature.
            AddVectorFeature2(entity2, viewIndex, byLayer)

        Next

        ss3.Delete()
        Exit Sub
errorhandler:
        If Not ss3 Is Nothing Then ss3.Delete()
        If Err.Number <> 0 Then Err.Raise(Err.Number, "AddFeatures", Err.Description)
    End Sub

#End Region

#Region " Handle the loading / unloading of Mivolor viewer UI "

    Private Sub Form_Load()

        On Error GoTo errorhandler
        MivolorViewer1.SetProductNameAndVersion("FentafenMIVOLOR plug-in for AutoCAD", "4.0.0")

        ' Binds to a running AutoCAD registered under this ProgID. If none is running, the error
        ' goes to the handler below and the rest of the setup is skipped.
        acadApp = CreateObject("AutoCAD.Application.18.2")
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

        ' Starts with no selected point. RefreshLayer draws no point until a real one is set.
        selectedx = -999
        selectedy = -999
        aColors = New AcadColors()

        ' Add document eventhandlers.
        AddHandler Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.DocumentActivated, AddressOf ActivatedDocumentChanged
        ' Every call of Form_Load adds these handlers again. Nothing in this class removes them.
        AddHandler Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.DocumentDestroyed, AddressOf OnDocumentDestroyed


        Exit Sub

errorhandler:
        MessageBox.Show("UserControl_Show error " & Err.Description & " " & Err.Source, Application.ProductName)
    End Sub

    Private Sub UserControl_Terminate()
        DocEvents = Nothing
    End Sub

    Private Sub SearchImage()

        On Error GoTo errorhandler

        Dim point As Object
        Dim X As Double
        Dim Y As Double

        ' Set active AutoCAD document.
        SetActiveDocument()

        If doc Is Nothing Then
            MessageBox.Show("No active document present")
            Exit Sub
        End If

        ' The user picks a point in the drawing. Its x and y become the viewer's new centre.
        point = doc.Utility.GetPoint()

        X = point.GetValue(0)
        Y = point.GetValue(1)

        MivolorViewer1.GoToCoord(X, Y)

        Exit Sub

errorhandler:
        If Err.Number <> 0 Then Err.Raise(Err.Number, "SearchImage", Err.Description)
    End Sub

#End Region

#Region " Handle AutoCAD stuff "

    Private Sub AddVectorFeature2(ByRef elem As AcadInteropCommon.AcadEntity, ByVal viewIndex As Integer, ByVal IsByLayer As Boolean)

        On Error GoTo errorhandler

        Dim name As String = ""
        Dim entity As AcadInteropCommon.AcadEntity = elem
        ' Only lightweight polylines, lines and points produce a feature. Any other object type
        ' starts the vertex list and adds nothing to it.
        MivolorViewer1.StartAddingVertexes()

        If entity.ObjectName = "AcDbPolyline" Then
            Dim pline As AcadInteropCommon.AcadLWPolyline = entity
            Dim x As Double
            Dim y As Double
            name = pline.Layer
            ' A lightweight polyline's Coordinates is a flat 2D list x0, y0, x1, y1, ... with no
            ' z. Three vertices give six doubles, and i takes 0, 2, 4.
            Dim vertexes() As Double = DirectCast(pline.Coordinates, Double())
            For i As Integer = vertexes.GetLowerBound(0) To vertexes.GetUpperBound(0) Step 2
                x = vertexes(i)
                y = vertexes(i + 1)

                MivolorViewer1.AddVertex(x, y)
            Next
            MivolorViewer1.AddPolylineFromVertexes(name, viewIndex, True, IsByLayer)
        ElseIf entity.ObjectName = "AcDbLine" Then
            Dim line As AcadInteropCommon.AcadLine = entity

            name = line.Layer
            ' StartPoint and EndPoint hold x, y, z. Only x and y are passed to the viewer.
            MivolorViewer1.AddVertex(line.StartPoint(0), line.StartPoint(1))
            MivolorViewer1.AddVertex(line.EndPoint(0), line.EndPoint(1))
            MivolorViewer1.AddPolylineFromVertexes(name, viewIndex, True, IsByLayer)

        ElseIf entity.ObjectName = "AcDbPoint" Then
            Dim point As AcadInteropCommon.AcadPoint = entity
            name = point.Layer
            MivolorViewer1.AddVertex(point.Coordinates(0), point.Coordinates(1))
            MivolorViewer1.AddPointsFromVertexes(name, viewIndex, True, IsByLayer)

        End If

        Exit Sub
errorhandler:
        If Err.Number <> 0 Then Err.Raise(Err.Number, "AddVectorFeature", Err.Description)
    End Sub

    Private Sub SetLayerStyle(ByRef layer As AcadInteropCommon.AcadLayer, ByVal viewIndex As Integer)

        On Error GoTo errorhandler

        Dim red As Integer
        Dim green As Integer
        Dim blue As Integer

        ' TrueColor is converted to red, green and blue through AcadColors.
        Dim layercolor As AcadInteropCommon.AcadAcCmColor = layer.TrueColor
        Dim lineweight As AcadInteropCommon.AcLineWeight = layer.LineWeight

        red = aColors.AcadColorToRed(layercolor)
        green = aColors.AcadColorToGreen(layercolor)
        blue = aColors.AcadColorToBlue(layercolor)

        Dim width = LineWeightToWidth(lineweight)

        MivolorViewer1.AddPenInLayerStyle(layer.Name, viewIndex, True, red, green, blue, 255, "Flat", 0, "Solid", "Flat", "Flat", "Miter", width)

        Exit Sub

' A layer whose colour or lineweight cannot be read gets no pen. The error is not reported.
errorhandler:

    End Sub

    Private Sub SetFeatureStyle(ByRef elem As AcadInteropCommon.AcadEntity)

        On Error GoTo errorhandler

        Dim width As Integer = 2
        Dim red As Integer
        Dim green As Integer
        Dim blue As Integer

        Dim entitycolor As AcadInteropCommon.AcadAcCmColor = elem.TrueColor

        red = aColors.AcadColorToRed(entitycolor)
        green = aColors.AcadColorToGreen(entitycolor)
        blue = aColors.AcadColorToBlue(entitycolor)

        Dim lineweight As AcadInteropCommon.AcLineWeight = elem.LineWeight

        width = LineWeightToWidth(lineweight)

        MivolorViewer1.AddPenInFeatureStyle(red, green, blue, 255, "Flat", 0, "Solid", "Flat", "Flat", "Miter", width)

        Exit Sub

' A feature whose style cannot be read is added without its own pen, and no error is shown.
errorhandler:

    End Sub

    Private Function IsByLayer(ByRef elem As AcadInteropCommon.AcadEntity) As Boolean
        ' A feature uses the layer pen only when both its colour and its lineweight are ByLayer.
        ' An entity with ByLayer colour but its own lineweight gets its own pen.
        Return elem.TrueColor.ColorMethod = AcadInteropCommon.AcColorMethod.acColorMethodByLayer And elem.Lineweight = AcadInteropCommon.AcLineWeight.acLnWtByLayer
    End Function

    ''' <summary>
    ''' Maps AutoCAD lineweights (named in hundredths of a millimetre) to viewer pen widths 2 to 26.
    ''' For example, acLnWt025 (0.25 mm) gives 9. ByLayer, ByBlock, Default and any unlisted value
    ''' fall to 2, the same as 0.00 mm.
    ''' </summary>
    Private Function LineWeightToWidth(ByVal LineWeight As AcadInteropCommon.AcLineWeight) As Integer
        Select Case LineWeight
            Case AcadInteropCommon.AcLineWeight.acLnWt000
                Return 2
            Case AcadInteropCommon.AcLineWeight.acLnWt005
                Return 3
            Case AcadInteropCommon.AcLineWeight.acLnWt009
                Return 4
            Case AcadInteropCommon.AcLineWeight.acLnWt013
                Return 5
            Case AcadInteropCommon.AcLineWeight.acLnWt015
                Return 6
            Case AcadInteropCommon.AcLineWeight.acLnWt018
                Return 7
            Case AcadInteropCommon.AcLineWeight.acLnWt020
                Return 8
            Case AcadInteropCommon.AcLineWeight.acLnWt025
                Return 9
            Case AcadInteropCommon.AcLineWeight.acLnWt030
                Return 10
            Case AcadInteropCommon.AcLineWeight.acLnWt035
                Return 11
            Case AcadInteropCommon.AcLineWeight.acLnWt040
                Return 12
            Case AcadInteropCommon.AcLineWeight.acLnWt050
                Return 13
            Case AcadInteropCommon.AcLineWeight.acLnWt053
                Return 14
            Case AcadInteropCommon.AcLineWeight.acLnWt060
                Return 15
            Case AcadInteropCommon.AcLineWeight.acLnWt070
                Return 16
            Case AcadInteropCommon.AcLineWeight.acLnWt080
                Return 17
            Case AcadInteropCommon.AcLineWeight.acLnWt090
                Return 18
            ' Width 19 is never returned. The step from acLnWt090 goes straight to 20.
            Case AcadInteropCommon.AcLineWeight.acLnWt100
                Return 20
            Case AcadInteropCommon.AcLineWeight.acLnWt106
                Return 21
            Case AcadInteropCommon.AcLineWeight.acLnWt120
                Return 22
            Case AcadInteropCommon.AcLineWeight.acLnWt140
                Return 23
            Case AcadInteropCommon.AcLineWeight.acLnWt158
                Return 24
            Case AcadInteropCommon.AcLineWeight.acLnWt200
                Return 25
            Case AcadInteropCommon.AcLineWeight.acLnWt211
                Return 26
            Case Else
                Return 2
        End Select

    End Function

#End Region

End Class
End Namespace

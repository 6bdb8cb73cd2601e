' A map tool for ArcMap that centres the viewer on the point the user clicks. The constructor sets
' the plugin log file name, hooks unhandled exceptions and configures GDAL/OGR: a debug log under
' the user's application data folder, GDAL_DATA set to the plugin's own folder, and registration
' of all drivers. OnMouseUp finds the viewer window by its ID and offers to open it if hidden. It
' converts the click to map coordinates, sends them to the viewer, clears its table and refills it
' through SetTableInfo. SetTableInfo reads m_focusMap, so it depends on OnMouseUp setting that
' field first.
Imports ESRI.ArcGIS.Desktop.AddIns
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports System.IO
Imports System.Windows.Forms

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display


Imports Fentafen.Mivolor.Controls

Partial Public Class FentafenMIVOLORCenterTool
    Inherits ESRI.ArcGIS.Desktop.AddIns.Tool


    ''' <summary>
    ''' Holds the AppDomain whose UnhandledException event is routed to MyHandler.
    ''' </summary>
    Public currentDomain As AppDomain
    ''' <summary>
    ''' Records only the exception message, on the console and in the plugin log at Information
    ''' level.
    ''' </summary>
    Public Sub MyHandler(ByVal sender As Object, ByVal args As System.UnhandledExceptionEventArgs)
        Dim e As System.Exception = CType(args.ExceptionObject, System.Exception)
        Console.WriteLine("Fentafen FentafenMIVOLORCenterTool caught UnhandledException: " + e.Message())
        Ext.Logger.WriteEntry("Fentafen FentafenMIVOLORCenterTool caught unhandled exception " + e.Message(), Ext.Logger.LogLevels.Information)
    End Sub

    ''' <summary>
    ''' Active view of the focus map, set on each click and read by SetTableInfo to walk the layers.
    ''' </summary>
    Private m_focusMap As IActiveView

    Public Sub New()
        Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
        Try
            ' Set before the first WriteEntry so that the startup entries go to this log file.
            Ext.Logger.LogName = "Plugin_ArGIS_log.txt"

            currentDomain = AppDomain.CurrentDomain
            AddHandler currentDomain.UnhandledException, AddressOf MyHandler

            Ext.Logger.WriteEntry("Startup plugin " + asm.GetName.ToString(), Ext.Logger.LogLevels.Information)

            ' A GDAL failure is logged as a Warning and does not abort construction; the outer
            ' Catch logs anything else as Critical.
            Try
                'Configure GDAL, register and OGR
                Ext.Logger.WriteEntry("Configuring GDAL", Ext.Logger.LogLevels.Information)

                ' SpecialFolder.ApplicationData is the per-user roaming folder; the GDAL log sits
                ' in the "FentafenMIVOLOR Plugins" folder under it.
                Dim LocalApplicationData As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData)
                Dim userApplicationDataPath As String = Path.Combine(LocalApplicationData, "FentafenMIVOLOR Plugins")
                Dim ArGISGDALLogFilename As String = "Plugin_ArGIS_GDAL_log.txt"

                Ext.Logger.WriteEntry("Setting GDAL log to: " + System.IO.Path.Combine(userApplicationDataPath, ArGISGDALLogFilename), Ext.Logger.LogLevels.Information)
                ' With CPL_LOG set to a file, CPL_DEBUG and CPL_LOG_ERRORS send GDAL debug and
                ' error messages to that file.
                OSGeo.GDAL.Gdal.SetConfigOption("CPL_DEBUG", "ON")
                OSGeo.GDAL.Gdal.SetConfigOption("CPL_LOG", System.IO.Path.Combine(userApplicationDataPath, ArGISGDALLogFilename))
                OSGeo.GDAL.Gdal.SetConfigOption("CPL_LOG_ERRORS", "ON")

                ' GDAL looks for its support files in the folder that holds the executing plugin
                ' assembly.
                Dim app_data_GDAL As String = System.IO.Path.GetDirectoryName(asm.Location)
                OSGeo.GDAL.Gdal.SetConfigOption("GDAL_DATA", app_data_GDAL)
                Ext.Logger.WriteEntry("FentafenMIVOLORViewerButton Gdal.SetConfigOption GDAL_DATA " & app_data_GDAL, Ext.Logger.LogLevels.Information)
                ' Reading the option back logs the value GDAL actually holds, not the one that was
                ' intended.
                Ext.Logger.WriteEntry("FentafenMIVOLORViewerButton reading GDAL_DATA " & OSGeo.GDAL.Gdal.GetConfigOption("GDAL_DATA", Nothing), Ext.Logger.LogLevels.Information)

                Ext.Logger.WriteEntry("Gdal.AllRegister()...", Ext.Logger.LogLevels.Information)
                ' GDAL raster drivers and OGR vector drivers are registered separately, so both
                ' calls are needed.
                OSGeo.GDAL.Gdal.AllRegister()
                Ext.Logger.WriteEntry("OSGeo.OGR.Ogr.RegisterAll()...", Ext.Logger.LogLevels.Information)
                OSGeo.OGR.Ogr.RegisterAll()

                Ext.Logger.WriteEntry("GDAL config DONE!", Ext.Logger.LogLevels.Information)
            Catch ex As Exception
                Ext.Logger.WriteEntry("GDAL init Exception " & ex.ToString(), Ext.Logger.LogLevels.Warning)
            End Try

        Catch ex As Exception
            Ext.Logger.WriteEntry("Exception Startup plugin " + asm.GetName().ToString() + " - Exception: " & ex.ToString(), Ext.Logger.LogLevels.Critical)
            Console.WriteLine("Exception Startup plugin " + asm.GetName.ToString + " - Exception: " + ex.ToString())
        End Try


    End Sub

    ''' <summary>
    ''' The tool stays disabled until the add-in hook has supplied the ArcMap application.
    ''' </summary>
    Protected Overrides Sub OnUpdate()
        Me.Enabled = My.ArcMap.Application IsNot Nothing
    End Sub

    Protected Overrides Sub OnMouseUp(arg As MouseEventArgs)
        Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
        Try
            Ext.Logger.LogName = "Plugin_ArGIS_log.txt"

            currentDomain = AppDomain.CurrentDomain
            ' Removing before adding keeps a single subscription, however many times the user
            ' clicks.
            RemoveHandler currentDomain.UnhandledException, AddressOf MyHandler
            AddHandler currentDomain.UnhandledException, AddressOf MyHandler

            Dim app_data_GDAL As String = System.IO.Path.GetDirectoryName(asm.Location)
            ' The same driver registration and GDAL_DATA setting as in the constructor run again
            ' on every click.
            OSGeo.GDAL.Gdal.AllRegister()
            OSGeo.OGR.Ogr.RegisterAll()
            OSGeo.GDAL.Gdal.SetConfigOption("GDAL_DATA", app_data_GDAL)
            Ext.Logger.WriteEntry("FentafenMIVOLORCenterTool OnMouseUp Gdal.SetConfigOption GDAL_DATA " & app_data_GDAL, Ext.Logger.LogLevels.Information)

            Dim windowUid As UID
            Dim fentafenURBEXdockWindow As IDockableWindow

            windowUid = New UIDClass
            ' The window is looked up by its registered ID string, so this value must match the
            ' dockable window's ID.
            windowUid.Value = My.ThisAddIn.IDs.FentafenMIVOLORDockableWindow
            fentafenURBEXdockWindow = My.ArcMap.DockableWindowManager.GetDockableWindow(windowUid)
            ' Returning here also skips the base OnMouseUp call at the end.
            If fentafenURBEXdockWindow Is Nothing Then
                Ext.Logger.WriteEntry("FentafenMIVOLORCenterTool dockWindow Is Nothing", Ext.Logger.LogLevels.Information)
                Return
            End If

            If Not fentafenURBEXdockWindow.IsVisible Then
                ' If the user answers No, the viewer stays hidden and nothing is centred; the base
                ' call is skipped here too.
                Dim loadLasRes As DialogResult = MessageBox.Show("Open FentafenMIVOLOR viewer?", "FentafenMIVOLOR extension", MessageBoxButtons.YesNo)
                If loadLasRes = Windows.Forms.DialogResult.Yes Then
                    fentafenURBEXdockWindow.Show(True)
                Else
                    Return
                End If
            End If

            Dim mxApp As IMxDocument = (My.ArcMap.Document)

            m_focusMap = TryCast(mxApp.FocusMap, IActiveView)
            ' arg.X and arg.Y are screen pixels, and the current display transformation turns them
            ' into map units. For example, a click at pixel (100, 50) becomes the map point drawn
            ' under that pixel at the present zoom.
            Dim clickPoint As IPoint = m_focusMap.ScreenDisplay.DisplayTransformation.ToMapPoint(arg.X, arg.Y)

            ' Need to get user input through mouse up event.
            FentafenMIVOLORDockableWindow.GoToCoord(clickPoint.X, clickPoint.Y)
            ' Clearing first means the rows shown belong only to the layers read for this click.
            FentafenMIVOLORDockableWindow.RemoveAllTableInfo()
            Me.SetTableInfo()

        Catch ex As Exception
            ' Any failure is logged as Critical. Execution then continues, so the base handler
            ' still runs.
            Ext.Logger.WriteEntry("FentafenMIVOLORCenterTool OnMouseUp - " + asm.GetName().ToString() + " - Exception: " & ex.ToString(), Ext.Logger.LogLevels.Critical)
        End Try

        MyBase.OnMouseUp(arg)


    End Sub


    ''' <summary>
    ''' Passes each layer of the focus map, in index order, to SetTableInfoForLayer together with
    ''' one summary string that starts empty. An exception from any layer stops the loop for the
    ''' remaining layers, and it is logged.
    ''' </summary>
    Private Sub SetTableInfo()
        Try

            Ext.Logger.WriteEntry("SetTableInfo()", Ext.Logger.LogLevels.Information)
            If (m_focusMap Is Nothing) Then
                Return
            End If

            ' In ArcObjects the focus map object implements both IActiveView and IMap, so this
            ' cast gets the same map back.
            Dim focusedMap As IMap = TryCast(m_focusMap, IMap)
            Dim summaryRep As String = String.Empty
            ' A map with no layers leaves the loop body unrun and the table empty.
            For layerIndex As Integer = 0 To focusedMap.LayerCount - 1
                SetTableInfoForLayer(focusedMap.Layer(layerIndex), summaryRep)
            Next
        Catch ex As Exception
            Ext.Logger.WriteEntry("SetTableInfo() Exception:" & ex.ToString(), Ext.Logger.LogLevels.Critical)
            Console.WriteLine("SetTableInfo() - Exception: " + ex.ToString)
        End Try

    End Sub


    ''' <summary>
    ''' A crosshair cursor is shown while the tool is active.
    ''' </summary>
    Protected Overrides Sub OnActivate()
        Me.Cursor = Cursors.Cross
    End Sub

End Class

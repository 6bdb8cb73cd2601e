' Defines an ArcMap add-in button that shows or hides a dockable window. The constructor names the
' log file and points GDAL's debug log at a file under the user's AppData folder. It sets
' GDAL_DATA to the assembly's folder and registers the GDAL and OGR drivers, then subscribes
' MyHandler to the AppDomain's unhandled exceptions. OnClick looks up the dockable window by its
' add-in ID and flips its visibility, while OnUpdate keeps the button enabled. Errors are logged
' and swallowed rather than rethrown.
Imports Fentafen.Mivolor.Controls.Ext
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem

Public Class FentafenMIVOLORViewerButton
    Inherits ESRI.ArcGIS.Desktop.AddIns.Button

    Public currentDomain As AppDomain
    Public myAssy As System.Reflection.Assembly
    ''' <summary>
    ''' Receives exceptions left uncaught anywhere in the AppDomain, not only this add-in's; it only
    ''' logs the message and cannot stop a terminating exception.
    ''' </summary>
    Public Sub MyHandler(ByVal sender As Object, ByVal args As UnhandledExceptionEventArgs)
        Dim e As Exception = CType(args.ExceptionObject, Exception)
        Console.WriteLine("Fentafen FentafenMIVOLORViewerButton caught UnhandledException: " + e.Message)
        Logger.WriteEntry("Fentafen FentafenMIVOLORViewerButton caught unhandled exception " + e.Message, Logger.LogLevels.Critical)
    End Sub
    Public Sub New()

        ' Assigned before the Try because the Catch blocks and OnClick read myAssy to build their
        ' log messages.
        myAssy = System.Reflection.Assembly.GetExecutingAssembly()
        currentDomain = System.AppDomain.CurrentDomain

        Try
            ' Set before the first WriteEntry so startup entries use this name; OnClick sets it
            ' again.
            Logger.LogName = "Plugin_ArGIS_log.txt"
            Logger.WriteEntry("Startup plugin " + myAssy.GetName().ToString(), Logger.LogLevels.Critical)

            ' The inner Try keeps a GDAL setup failure from skipping the handler registration
            ' below; such a failure is logged only as a warning.
            Try
                Logger.WriteEntry("Configuring GDAL", Logger.LogLevels.Critical)
                Dim AppDataPath As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
                Dim LogDir As String = IO.Path.Combine(AppDataPath, "FentafenMIVOLOR Plugins")
                Dim GDALlog As String = "Plugin_ArGIS_GDAL_log.txt"
                Logger.WriteEntry("Setting GDAL log to: " + IO.Path.Combine(LogDir, GDALlog), Logger.LogLevels.Critical)
                OSGeo.GDAL.Gdal.SetConfigOption("CPL_DEBUG", "ON")
                ' The log folder under AppData is combined here but not created by this code.
                OSGeo.GDAL.Gdal.SetConfigOption("CPL_LOG", IO.Path.Combine(LogDir, GDALlog))
                OSGeo.GDAL.Gdal.SetConfigOption("CPL_LOG_ERRORS", "ON")
                Dim siteDir As String = IO.Path.GetDirectoryName(myAssy.Location)
                ' GDAL support files are therefore looked up beside the add-in assembly.
                OSGeo.GDAL.Gdal.SetConfigOption("GDAL_DATA", siteDir)
                Logger.WriteEntry("FentafenMIVOLORViewerButton Gdal.SetConfigOption GDAL_DATA " + siteDir, Logger.LogLevels.Critical)
                ' Reads the option back so the log shows the value GDAL actually holds.
                Logger.WriteEntry("FentafenMIVOLORViewerButton reading GDAL_DATA " + OSGeo.GDAL.Gdal.GetConfigOption("GDAL_DATA", Nothing), Logger.LogLevels.Critical)
                Logger.WriteEntry("Gdal.AllRegister()...", Logger.LogLevels.Critical)
                OSGeo.GDAL.Gdal.AllRegister()
                Logger.WriteEntry("OSGeo.OGR.Ogr.RegisterAll()...", Logger.LogLevels.Critical)
                OSGeo.OGR.Ogr.RegisterAll()
                Logger.WriteEntry("GDAL config DONE!", Logger.LogLevels.Critical)
            Catch ex As Exception
                Logger.WriteEntry("GDAL init Exception " + ex.ToString(), Logger.LogLevels.Warning)
            End Try

            currentDomain = System.AppDomain.CurrentDomain
            ' Each constructed instance adds its own subscription to MyHandler.
            AddHandler currentDomain.UnhandledException, AddressOf MyHandler

        Catch ex As Exception
            Logger.WriteEntry("Exception Startup plugin " + myAssy.GetName().ToString() + " - Exception: " + ex.ToString(), Logger.LogLevels.Critical)
            Console.WriteLine("Exception FentafenMIVOLORViewerButton plugin " + myAssy.GetName().ToString() + " - Exception: " + ex.ToString())
        End Try
    End Sub

    Protected Overloads Overrides Sub OnClick()

        Try
            Logger.LogName = "Plugin_ArGIS_log.txt"
            Logger.WriteEntry("OnClick FentafenMIVOLORViewerButton", Logger.LogLevels.Critical)
            Dim dockWindow As IDockableWindow = Nothing

            'Get the dockable window's UID
            Dim dockWindowUid As UID = New UIDClass
            ' This ID must match the dockable window declared in the add-in, or the lookup below
            ' finds nothing.
            dockWindowUid.Value = My.ThisAddIn.IDs.FentafenMIVOLORDockableWindow

            'Get the dockable window
            dockWindow = My.ArcMap.DockableWindowManager.GetDockableWindow(dockWindowUid)
            ' If the lookup yields Nothing, the click is logged and otherwise ignored.
            If dockWindow Is Nothing Then
                Logger.WriteEntry("OnClick FentafenMIVOLORViewerButton dockWindow Is Nothing", Logger.LogLevels.Critical)
                Return
            End If
            ' Passing the negated visibility makes one click hide a shown window and the next
            ' click show it again.
            dockWindow.Show(Not dockWindow.IsVisible())

        Catch ex As Exception
            Logger.WriteEntry("Exception Startup plugin " + myAssy.GetName().ToString() + " - Exception: " + ex.ToString(), Logger.LogLevels.Critical)
            Console.WriteLine("Exception FentafenMIVOLORViewerButton OnClick " + myAssy.GetName().ToString() + " - Exception: " + ex.ToString())
        End Try
    End Sub

    Protected Overloads Overrides Sub OnUpdate()
        ' The button stays enabled whatever the map state, so OnClick has to cope with a missing
        ' window itself.
        Enabled = True
    End Sub

End Class

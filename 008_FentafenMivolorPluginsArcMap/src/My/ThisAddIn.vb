' Fixed identifying strings for the add-in: its name, its component IDs, its add-in ID and its
' descriptive details. Option Strict forbids implicit narrowing conversions in this module. The
' dockable window ID is what the center tool uses to find the viewer panel.
Option Explicit On
Option Strict On

Namespace My
Friend Module ThisAddIn
    Friend ReadOnly Property Name() As String
        Get
            Return "Fentafen.Mivolor.Plugins.ArcMap.10_x"
        End Get
    End Property

    ''' <summary>
    ''' These strings identify the add-in's components. The tool puts FentafenMIVOLORDockableWindow
    ''' into a UID to find the viewer panel, so changing one value alone breaks that lookup.
    ''' </summary>
    Friend Class IDs
        ''' <summary>
        ''' Each component ID is the project prefix followed by an underscore and the component's
        ''' class name.
        ''' </summary>
        Friend Shared ReadOnly Property FentafenMIVOLORViewerButton() As String
            Get
                Return "FentafenMivolorPluginsArcMap_FentafenMIVOLORViewerButton"
            End Get
        End Property
        ''' <summary>
        ''' The ID of the click tool defined in FentafenMIVOLORCenterTool.
        ''' </summary>
        Friend Shared ReadOnly Property FentafenMIVOLORCenterTool() As String
            Get
                Return "FentafenMivolorPluginsArcMap_FentafenMIVOLORCenterTool"
            End Get
        End Property

        Friend Shared ReadOnly Property FentafenMIVOLORDockableWindow() As String
            Get
                Return "FentafenMivolorPluginsArcMap_FentafenMIVOLORDockableWindow"
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The add-in ID is returned as a fixed string, written without braces.
    ''' </summary>
    Friend ReadOnly Property AddInID() As String
        Get
            Return "73E658AC-3234-D5D9-5837-5075830D543A"
        End Get
    End Property
    Friend ReadOnly Property Company() As String
        Get
            Return "Example Geodata Ltd"
        End Get
    End Property
    ''' <summary>
    ''' The version is plain text, and nothing here parses it or compares it.
    ''' </summary>
    Friend ReadOnly Property Version() As String
        Get
            Return "4.0.23"
        End Get
    End Property
    Friend ReadOnly Property Description() As String
        Get
            Return "Adds integration for FentafenMIVOLOR data inside ArcMap."
        End Get
    End Property
    Friend ReadOnly Property Author() As String
        Get
            Return "Example Geodata Ltd"
        End Get
    End Property
    ''' <summary>
    ''' The brackets are needed because Date is a Visual Basic keyword; the property returns text,
    ''' not a Date value.
    ''' </summary>
    Friend ReadOnly Property [Date]() As String
        Get
            Return "22/09/2015"
        End Get
    End Property
End Module
End Namespace

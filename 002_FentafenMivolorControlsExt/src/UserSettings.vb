Imports Microsoft.Win32
Imports System.Collections.Specialized
Imports Fentafen.Mivolor.Licensing

''' <summary>
''' All state is Shared, so one set of values serves the whole process. Every property reads
''' HKCU\Software\FentafenMIVOLOR\Plugins on each get and writes there on each set. Values are
''' kept as text and converted on the way in and on the way out.
''' </summary>
Friend Class UserSettings

#Region "Class Members"
    ''' <summary>
    ''' Each field holds its default until a valid value is read or a value is set, and after
    ''' that it holds the last such value. A field's initial value is what gets written to the
    ''' registry the first time its key is found missing.
    ''' </summary>
    Private Shared m_Datasources As New StringCollection
    Private Shared m_MeasurementUnits As String = "Meters"
    Private Shared m_PrintImageProperties As Boolean = False
    Private Shared m_PrintImageVisibleExtent As Boolean = False
    Private Shared m_PrintShootDate As Boolean = False
    Private Shared m_PrintMeasurements As Boolean = False
    Private Shared m_Language As String = "en"
    Private Shared m_UseProxy As Boolean = False
    Private Shared m_ProxyAddress As String = ""
    Private Shared m_ProxyUser As String = ""
    Private Shared m_ProxyPassword As String = ""
    Private Shared m_SynchronizeViews As Boolean = False
    Private Shared m_ShowVisibleExtent As Boolean = False
    Private Shared m_ShowTotalExtent As Boolean = False
    Private Shared m_SaveLocationProjection As String = "Mercator"
    Private Shared m_SavingTable As String = ""
    Private Shared m_SavingFieldArea As String = ""
    Private Shared m_SavingFieldDistance As String = ""
    Private Shared m_SavingFieldHeight As String = ""
    Private Shared m_SavingFieldElevation As String = ""
    Private Shared m_SavingFieldX As String = ""
    Private Shared m_SavingFieldY As String = ""
    Private Shared m_SavingFieldBearing As String = ""
    Private Shared m_OverlayFaster As Boolean = False
    Private Shared m_OverlayFasterNumPoints As Integer = 100
    Private Shared m_CacheFolder As String = ""
    Private Shared m_LayoutType As String = "Mono"
    Private Shared m_DualSplitContainer1 As Double = 50D
    Private Shared m_TriSplitContainer2 As Double = 50D
    Private Shared m_TriSplitContainer4 As Double = 50D
    Private Shared m_TetraSplitContainer1 As Double = 50D
    Private Shared m_TetraSplitContainer3 As Double = 50D
    Private Shared m_TetraSplitContainer4 As Double = 50D
    Private Shared m_PentaSplitContainer1 As Double = 33D
    Private Shared m_PentaSplitContainer2 As Double = 33D
    Private Shared m_PentaSplitContainer3 As Double = 50D
    Private Shared m_PentaSplitContainer4 As Double = 50D
    Private Shared m_MonoViewFrame3Mode As String = "ORTHO"
    Private Shared m_DualViewFrame1Mode As String = "ORTHO"
    Private Shared m_DualViewFrame3Mode As String = "NORTH"
    Private Shared m_TriViewFrame3Mode As String = "ORTHO"
    Private Shared m_TriViewFrame4Mode As String = "NORTH"
    Private Shared m_TriViewFrame5Mode As String = "SOUTH"
    Private Shared m_TetraViewFrame1Mode As String = "ORTHO"
    Private Shared m_TetraViewFrame2Mode As String = "WEST"
    Private Shared m_TetraViewFrame4Mode As String = "NORTH"
    Private Shared m_TetraViewFrame5Mode As String = "SOUTH"
    Private Shared m_PentaViewFrame1Mode As String = "WEST"
    Private Shared m_PentaViewFrame2Mode As String = "EAST"
    Private Shared m_PentaViewFrame3Mode As String = "ORTHO"
    Private Shared m_PentaViewFrame4Mode As String = "NORTH"
    Private Shared m_PentaViewFrame5Mode As String = "SOUTH"
    Private Shared m_MonoViewFrame3Zoom As Integer = 18
    Private Shared m_DualViewFrame1Zoom As Integer = 18
    Private Shared m_DualViewFrame3Zoom As Integer = 18
    Private Shared m_TriViewFrame3Zoom As Integer = 18
    Private Shared m_TriViewFrame4Zoom As Integer = 18
    Private Shared m_TriViewFrame5Zoom As Integer = 18
    Private Shared m_TetraViewFrame1Zoom As Integer = 18
    Private Shared m_TetraViewFrame2Zoom As Integer = 18
    Private Shared m_TetraViewFrame4Zoom As Integer = 18
    Private Shared m_TetraViewFrame5Zoom As Integer = 18
    Private Shared m_PentaViewFrame1Zoom As Integer = 18
    Private Shared m_PentaViewFrame2Zoom As Integer = 18
    Private Shared m_PentaViewFrame3Zoom As Integer = 18
    Private Shared m_PentaViewFrame4Zoom As Integer = 18
    Private Shared m_PentaViewFrame5Zoom As Integer = 18
    ''' <summary>
    ''' The EPSG code, name and parameter string are three separate keys. Their defaults
    ''' describe the same spherical Mercator projection, but nothing here keeps the stored
    ''' values in step, so a change of projection needs all three set.
    ''' </summary>
    Private Shared m_GISProjectionEPSG As Integer = 3785
    Private Shared m_GISProjectionName As String = "Mercator Spheric"
    ''' <summary>
    ''' +a and +b are equal, which makes the ellipsoid a sphere with a radius of 6378137 m.
    ''' </summary>
    Private Shared m_GISProjectionParams As String = "+proj=merc +a=6378137 +b=6378137 +lat_ts=0.0 +lon_0=0.0 +x_0=0.0 +y_0=0 +k=1.0 +units=m +nadgrids=@null +no_defs"
    Private Shared m_LastX As Double = 0.0
    Private Shared m_LastY As Double = 0.0
    Private Shared m_LogLevel As String = "Full"
    Private Shared m_EPSGMostUsed As String = ""
    Private Shared m_BaseLayersDateFilter1 As String = ""
    Private Shared m_BaseLayersDateFilter2 As String = ""
    Private Shared m_BaseLayersDateFilter3 As String = ""
    Private Shared m_BaseLayersDateFilter4 As String = ""
    Private Shared m_BaseLayersDateFilter5 As String = ""
    Private Shared m_Synchronized1 As Boolean = False
    Private Shared m_Synchronized2 As Boolean = False
    Private Shared m_Synchronized3 As Boolean = False
    Private Shared m_Synchronized4 As Boolean = False
    Private Shared m_Synchronized5 As Boolean = False
    Private Shared m_BaseLayers1 As String = ""
    Private Shared m_BaseLayers2 As String = ""
    Private Shared m_BaseLayers3 As String = ""
    Private Shared m_BaseLayers4 As String = ""
    Private Shared m_BaseLayers5 As String = ""
    Private Shared m_TiledOverlayLayers1 As String = ""
    Private Shared m_TiledOverlayLayers2 As String = ""
    Private Shared m_TiledOverlayLayers3 As String = ""
    Private Shared m_TiledOverlayLayers4 As String = ""
    Private Shared m_TiledOverlayLayers5 As String = ""
    Private Shared m_TiledOverlayLayersDateFilter1 As String = ""
    Private Shared m_TiledOverlayLayersDateFilter2 As String = ""
    Private Shared m_TiledOverlayLayersDateFilter3 As String = ""
    Private Shared m_TiledOverlayLayersDateFilter4 As String = ""
    Private Shared m_TiledOverlayLayersDateFilter5 As String = ""
    Private Shared m_TiledOverlayLayersOrientation1 As String = ""
    Private Shared m_TiledOverlayLayersOrientation2 As String = ""
    Private Shared m_TiledOverlayLayersOrientation3 As String = ""
    Private Shared m_TiledOverlayLayersOrientation4 As String = ""
    Private Shared m_TiledOverlayLayersOrientation5 As String = ""

#End Region

#Region "Properties"
    ''' <summary>
    ''' The collection of configured datasources.
    ''' On read, a string is taken from the registry and converted to thecollection of datasources.
    ''' On write, the collection is converted to a string and stored in theregistry.
    ''' </summary>
    Public Shared Property Datasources() As StringCollection
        Get
            ' Unlike the other properties, this getter never stores the parsed list in
            ' m_Datasources. Only the setter and the fallback path below touch that field.
            Dim val As String = ReadSetting("Datasources")
            ' This branch is reached when nothing or an empty string is stored, which includes
            ' a previously saved empty collection. The current field is written back, and the
            ' field itself is returned, not a copy. Changes the caller makes to the returned
            ' collection therefore also change the fallback.
            If val Is Nothing Then
                Dim sb As New Text.StringBuilder
                ' The names are joined with commas and no trailing separator. For example,
                ' {"A", "B", "C"} is stored as "A,B,C". An empty collection is stored as "",
                ' which reads back as not set.
                For index As Integer = 0 To m_Datasources.Count - 1
                    sb.Append(m_Datasources(index))
                    If index <> m_Datasources.Count - 1 Then sb.Append(","c)
                Next
                Dim stringValue As String = sb.ToString()
                SaveSetting("Datasources", stringValue)
                Return m_Datasources
            Else
                ' Convert the string to a list of datasources, the datasource names are separated with a commadelimiter
                Dim datasourceList As New StringCollection
                ' Empty entries are dropped, so "A,,B," reads back as A and B. A name that
                ' itself contains a comma is split into two names, so names must not contain
                ' commas if they are to round-trip.
                For Each datasource As String In val.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                    datasourceList.Add(datasource)
                Next
                ' A new collection is built on every read. Edits to it are not saved until it
                ' is assigned back through the setter.
                Return datasourceList
            End If
        End Get
        Set(ByVal value As StringCollection)
            ' Save the string collection
            m_Datasources = value
            ' Convert the string collection to a string
            Dim sb As New Text.StringBuilder
            For index As Integer = 0 To m_Datasources.Count - 1
                sb.Append(m_Datasources(index))
                If index <> m_Datasources.Count - 1 Then sb.Append(","c)
            Next
            Dim stringValue As String = sb.ToString()
            ' store the converted string in the registry
            SaveSetting("Datasources", stringValue)
        End Set
    End Property
    ''' <summary>
    ''' The unit in which all measurements are taken.
    ''' </summary>
    Public Shared Property MeasurementUnits() As String
        Get
            Return GetStringSetting("MeasurementUnits", m_MeasurementUnits)
        End Get
        Set(ByVal value As String)
            SetStringSetting("MeasurementUnits", m_MeasurementUnits, value)
        End Set
    End Property
    ''' <summary>
    ''' The printing of the image properties is configured in the registry inthe form of a string.
    ''' On read, the string is taken from the registry and converted to aboolean value.
    ''' On write, the boolean value is converted to a string and stored inthe registry.
    ''' </summary>
    Public Shared Property PrintImageProperties() As Boolean
        Get
            Return GetBooleanSetting("PrintImageProperties", m_PrintImageProperties)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanSetting("PrintImageProperties", m_PrintImageProperties, value)
        End Set
    End Property
    ''' <summary>
    ''' The printing of the image visible extent is configured in the registry in the form of a string.
    ''' On read, the string is taken from the registry and converted to aboolean value.
    ''' On write, the boolean value is converted to a string and stored inthe registry.
    ''' </summary>
    Public Shared Property PrintImageVisibleExtent() As Boolean
        Get
            Return GetBooleanSetting("PrintImageVisibleExtent", m_PrintImageVisibleExtent)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanSetting("PrintImageVisibleExtent", m_PrintImageVisibleExtent, value)
        End Set
    End Property

    ''' <summary>
    ''' The printing of shoot date is configured in the registry inthe form of a string.
    ''' On read, the string is taken from the registry and converted to aboolean value.
    ''' On write, the boolean value is converted to a string and stored inthe registry.
    ''' </summary>
    Public Shared Property PrintShootDate() As Boolean
        Get
            Return GetBooleanSetting("PrintShootDate", m_PrintShootDate)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanSetting("PrintShootDate", m_PrintShootDate, value)
        End Set
    End Property
    ''' <summary>
    ''' The printing of measurements is configured in the registry inthe form of a string.
    ''' On read, the string is taken from the registry and converted to aboolean value.
    ''' On write, the boolean value is converted to a string and stored inthe registry.
    ''' </summary>
    Public Shared Property PrintMeasurements() As Boolean
        Get
            Return GetBooleanSetting("PrintMeasurements", m_PrintMeasurements)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanSetting("PrintMeasurements", m_PrintMeasurements, value)
        End Set
    End Property
    ''' <summary>
    ''' The language in which the application is running.
    ''' On read, a string is taken from the registry and converted to avlid enumeration value.
    ''' On write, the enumeration value is converted to a string and storedin the registry.
    ''' </summary>
    Public Shared Property Language() As Language
        Get
            ' The enum is stored by member name. A missing or empty entry yields m_Language,
            ' which is "en" unless it has been set.
            Dim val As String = GetStringSetting("Language", m_Language)
            ' The enum is named through its full namespace because, inside this class, the
            ' bare name Language resolves to this property rather than to the type.
            Dim result As Language = Fentafen.Mivolor.Controls.Ext.Language.en
            Try
                ' This Enum.Parse call is case-sensitive. It also accepts numeric text even
                ' when no member has that number, and such text comes back as an undefined
                ' Language value.
                result = CType([Enum].Parse(GetType(Language), val), Language)
            Catch
                ' Any parse failure resets both the field and the registry entry to "en", so a
                ' bad entry is repaired on the first read.
                result = Fentafen.Mivolor.Controls.Ext.Language.en
                m_Language = "en"
                SetStringSetting("Language", m_Language, result.ToString())
            End Try

            Return result
        End Get

        Set(ByVal value As Language)
            ' Stored as the member name, which is the form Enum.Parse reads back.
            SetStringSetting("Language", m_Language, value.ToString())
        End Set
    End Property
    ''' <summary>
    ''' The proxy settings tell you if a proxy server should be used in the communication with web servers.
    ''' On read, a string is taken from the registry and converted to avlid value that complies to the setting.
    ''' On write, the value is again stored in the registry.
    ''' </summary>
    Public Shared Property UseProxy() As Boolean
        Get
            Return GetBooleanSetting("UseProxy", m_UseProxy)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanSetting("UseProxy", m_UseProxy, value)
        End Set
    End Property
    ''' <summary>
    ''' The proxy settings tell you which proxy server to contact, this should contain a hostname or ipaddress.
    ''' On read, a string is taken from the registry and converted to avlid value that complies to the setting.
    ''' On write, the value is again stored in the registry.
    ''' </summary>
    Public Shared Property ProxyAddress() As String
        Get
            Return GetStringSetting("ProxyAddress", m_ProxyAddress)
        End Get
        Set(ByVal value As String)
            SetStringSetting("ProxyAddress", m_ProxyAddress, value)
        End Set
    End Property
    ''' <summary>
    ''' The proxy settings possibly include authorization which means that there is also a username to setup.
    ''' On read, a string is taken from the registry and converted to avlid value that complies to the setting.
    ''' On write, the value is again stored in the registry.
    ''' </summary>
    Public Shared Property ProxyUser() As String
        Get
            Return GetStringSetting("ProxyUser", m_ProxyUser)
        End Get
        Set(ByVal value As String)
            SetStringSetting("ProxyUser", m_ProxyUser, value)
        End Set
    End Property
    ''' <summary>
    ''' The proxy settings possibly include athorization which means that there is also a password to setup.
    ''' On read, a string is taken from the registry and decrypted with this machine's GUID, as Datasource does.
    ''' On write, the value is encrypted with that key and stored in the registry.
    ''' </summary>
    Public Shared Property ProxyPassword() As String
        Get
            Dim pwd As String = GetStringSetting("ProxyPassword", m_ProxyPassword)
            If pwd = String.Empty Then Return pwd
            Return New Crypto(License.GetMachineGUID().ToString).Decrypt(pwd)
        End Get
        Set(ByVal value As String)
            SetStringSetting("ProxyPassword", m_ProxyPassword, New Crypto(License.GetMachineGUID().ToString).Encrypt(value))
        End Set
    End Property

    ''' <summary>
    ''' This key is separate from Synchronized1 through Synchronized5. Setting one does not
    ''' change the others.
    ''' </summary>
    Public Shared Property SynchronizeViews() As Boolean
        Get

            Return GetBooleanSetting("SynchronizeViews", m_SynchronizeViews)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanSetting("SynchronizeViews", m_SynchronizeViews, value)
        End Set
    End Property
    ''' <summary>
    ''' Switch on/off the display of the visible extent of orthophotos on map
    ''' </summary>
    Public Shared Property ShowVisibleExtent() As Boolean
        Get
            Return GetBooleanSetting("ShowVisibleExtent", m_ShowVisibleExtent)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanSetting("ShowVisibleExtent", m_ShowVisibleExtent, value)
        End Set
    End Property
    ''' <summary>
    ''' Switch on/off the display of the total extent of the images displaying on map. (useful when zooming out)
    ''' </summary>
    Public Shared Property ShowTotalExtent() As Boolean
        Get
            Return GetBooleanSetting("ShowTotalExtent", m_ShowTotalExtent)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanSetting("ShowTotalExtent", m_ShowTotalExtent, value)
        End Set
    End Property

    Public Shared Property SaveLocationProjection() As String
        Get
            Return GetStringSetting("SaveLocationProjection", m_SaveLocationProjection)
        End Get
        Set(ByVal value As String)
            SetStringSetting("SaveLocationProjection", m_SaveLocationProjection, value)
        End Set
    End Property
    Public Shared Property SavingTable() As String
        Get
            Return GetStringSetting("SavingTable", m_SavingTable)
        End Get
        Set(ByVal value As String)
            SetStringSetting("SavingTable", m_SavingTable, value)
        End Set
    End Property
    Public Shared Property SavingFieldArea() As String
        Get
            Return GetStringSetting("SavingFieldArea", m_SavingFieldArea)
        End Get
        Set(ByVal value As String)
            SetStringSetting("SavingFieldArea", m_SavingFieldArea, value)
        End Set
    End Property
    Public Shared Property SavingFieldDistance() As String
        Get
            Return GetStringSetting("SavingFieldDistance", m_SavingFieldDistance)
        End Get
        Set(ByVal value As String)
            SetStringSetting("SavingFieldDistance", m_SavingFieldDistance, value)
        End Set
    End Property
    Public Shared Property SavingFieldHeight() As String
        Get
            Return GetStringSetting("SavingFieldHeight", m_SavingFieldHeight)
        End Get
        Set(ByVal value As String)
            SetStringSetting("SavingFieldHeight", m_SavingFieldHeight, value)
        End Set
    End Property
    Public Shared Property SavingFieldElevation() As String
        Get
            Return GetStringSetting("SavingFieldElevation", m_SavingFieldElevation)
        End Get
        Set(ByVal value As String)
            SetStringSetting("SavingFieldElevation", m_SavingFieldElevation, value)
        End Set
    End Property
    Public Shared Property SavingFieldX() As String
        Get
            Return GetStringSetting("SavingFieldX", m_SavingFieldX)
        End Get
        Set(ByVal value As String)
            SetStringSetting("SavingFieldX", m_SavingFieldX, value)
        End Set
    End Property
    Public Shared Property SavingFieldY() As String
        Get
            Return GetStringSetting("SavingFieldY", m_SavingFieldY)
        End Get
        Set(ByVal value As String)
            SetStringSetting("SavingFieldY", m_SavingFieldY, value)
        End Set
    End Property
    Public Shared Property SavingFieldBearing() As String
        Get
            Return GetStringSetting("SavingFieldBearing", m_SavingFieldBearing)
        End Get
        Set(ByVal value As String)
            SetStringSetting("SavingFieldBearing", m_SavingFieldBearing, value)
        End Set
    End Property
    Public Overloads Shared Property OverlayFaster() As Boolean
        Get
            Return GetBooleanSetting("OverlayFaster", m_OverlayFaster)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanSetting("OverlayFaster", m_OverlayFaster, value)
        End Set
    End Property
    Public Overloads Shared Property OverlayFasterNumPoints() As Integer
        Get
            ' No range check is done here. Zero or negative counts are returned as stored.
            Return GetIntegerSetting("OverlayFasterNumPoints", m_OverlayFasterNumPoints)
        End Get
        Set(ByVal value As Integer)
            SetIntegerSetting("OverlayFasterNumPoints", m_OverlayFasterNumPoints, value)
        End Set
    End Property

    ''' <summary>
    ''' The cache folder
    ''' </summary>
    Public Shared Property CacheFolder() As String
        Get
            Return GetStringSetting("CacheFolder", m_CacheFolder)
        End Get
        Set(ByVal value As String)
            SetStringSetting("CacheFolder", m_CacheFolder, value)
        End Set
    End Property

    ''' <summary>
    ''' The layout in which the images and sketchmap will be displayed.
    ''' </summary>
    Public Shared Property LayoutType() As Layout
        Get
            ' Stored as the Layout member name. Unlike the view-frame modes, this text is
            ' checked through Enum.Parse.
            Dim val As String = GetStringSetting("LayoutType", m_LayoutType)
            Dim result As Layout = Layout.Mono
            Try
                ' The rules are the same as for Language: parsing is case-sensitive, and
                ' numeric text is accepted even without a matching member.
                result = CType([Enum].Parse(GetType(Layout), val), Layout)
            Catch
                ' A failed parse replaces the stored text with "Mono", so the next read
                ' succeeds.
                result = Layout.Mono
                m_LayoutType = "Mono"
                SetStringSetting("LayoutType", m_LayoutType, result.ToString())
            End Try

            Return result
        End Get
        Set(ByVal value As Layout)
            SetStringSetting("LayoutType", m_LayoutType, value.ToString())
        End Set
    End Property


    ''' <summary>
    ''' The value goes through the culture-dependent Double path. No range check is done, so any
    ''' parseable number reaches the caller. The defaults are 50, except PentaSplitContainer1
    ''' and PentaSplitContainer2, which default to 33.
    ''' </summary>
    Public Shared Property DualSplitContainer1() As Double
        Get
            Return GetDoubleSetting("DualSplitContainer1", m_DualSplitContainer1)
        End Get
        Set(ByVal value As Double)
            SetDoubleSetting("DualSplitContainer1", m_DualSplitContainer1, value)
        End Set
    End Property


    Public Shared Property TriSplitContainer2() As Double
        Get
            Return GetDoubleSetting("TriSplitContainer2", m_TriSplitContainer2)
        End Get
        Set(ByVal value As Double)
            SetDoubleSetting("TriSplitContainer2", m_TriSplitContainer2, value)
        End Set
    End Property
    Public Shared Property TriSplitContainer4() As Double
        Get
            Return GetDoubleSetting("TriSplitContainer4", m_TriSplitContainer4)
        End Get
        Set(ByVal value As Double)
            SetDoubleSetting("TriSplitContainer4", m_TriSplitContainer4, value)
        End Set
    End Property
    Public Shared Property TetraSplitContainer1() As Double
        Get
            Return GetDoubleSetting("TetraSplitContainer1", m_TetraSplitContainer1)
        End Get
        Set(ByVal value As Double)
            SetDoubleSetting("TetraSplitContainer1", m_TetraSplitContainer1, value)
        End Set
    End Property
    Public Shared Property TetraSplitContainer3() As Double
        Get
            Return GetDoubleSetting("TetraSplitContainer3", m_TetraSplitContainer3)
        End Get
        Set(ByVal value As Double)
            SetDoubleSetting("TetraSplitContainer3", m_TetraSplitContainer3, value)
        End Set
    End Property
    Public Shared Property TetraSplitContainer4() As Double
        Get
            Return GetDoubleSetting("TetraSplitContainer4", m_TetraSplitContainer4)
        End Get
        Set(ByVal value As Double)
            SetDoubleSetting("TetraSplitContainer4", m_TetraSplitContainer4, value)
        End Set
    End Property
    Public Shared Property PentaSplitContainer1() As Double
        Get
            Return GetDoubleSetting("PentaSplitContainer1", m_PentaSplitContainer1)
        End Get
        Set(ByVal value As Double)
            SetDoubleSetting("PentaSplitContainer1", m_PentaSplitContainer1, value)
        End Set
    End Property
    Public Shared Property PentaSplitContainer2() As Double
        Get
            Return GetDoubleSetting("PentaSplitContainer2", m_PentaSplitContainer2)
        End Get
        Set(ByVal value As Double)
            SetDoubleSetting("PentaSplitContainer2", m_PentaSplitContainer2, value)
        End Set
    End Property
    Public Shared Property PentaSplitContainer3() As Double
        Get
            Return GetDoubleSetting("PentaSplitContainer3", m_PentaSplitContainer3)
        End Get
        Set(ByVal value As Double)
            SetDoubleSetting("PentaSplitContainer3", m_PentaSplitContainer3, value)
        End Set
    End Property
    Public Shared Property PentaSplitContainer4() As Double
        Get
            Return GetDoubleSetting("PentaSplitContainer4", m_PentaSplitContainer4)
        End Get
        Set(ByVal value As Double)
            SetDoubleSetting("PentaSplitContainer4", m_PentaSplitContainer4, value)
        End Set
    End Property
    ''' <summary>
    ''' The mode the images and sketchmap will be displayed.
    ''' </summary>
    Public Shared Property MonoViewFrame3Mode() As String
        Get
            ' The mode is free text and is not checked against any list here. Whatever the
            ' setter was given is returned, and an empty value falls back to the field
            ' default.
            Return GetStringSetting("MonoViewFrame3Mode", m_MonoViewFrame3Mode)
        End Get
        Set(ByVal value As String)
            SetStringSetting("MonoViewFrame3Mode", m_MonoViewFrame3Mode, value)
        End Set
    End Property
    ''' <summary>
    ''' The mode the images and sketchmap will be displayed.
    ''' </summary>
    Public Shared Property DualViewFrame1Mode() As String
        Get
            Return GetStringSetting("DualViewFrame1Mode", m_DualViewFrame1Mode)
        End Get
        Set(ByVal value As String)
            SetStringSetting("DualViewFrame1Mode", m_DualViewFrame1Mode, value)
        End Set
    End Property
    ''' <summary>
    ''' The mode the images and sketchmap will be displayed.
    ''' </summary>
    Public Shared Property DualViewFrame3Mode() As String
        Get
            Return GetStringSetting("DualViewFrame3Mode", m_DualViewFrame3Mode)
        End Get
        Set(ByVal value As String)
            SetStringSetting("DualViewFrame3Mode", m_DualViewFrame3Mode, value)
        End Set
    End Property
    ''' <summary>
    ''' The mode the images and sketchmap will be displayed.
    ''' </summary>
    Public Shared Property TriViewFrame3Mode() As String
        Get
            Return GetStringSetting("TriViewFrame3Mode", m_TriViewFrame3Mode)
        End Get
        Set(ByVal value As String)
            SetStringSetting("TriViewFrame3Mode", m_TriViewFrame3Mode, value)
        End Set
    End Property
    ''' <summary>
    ''' The mode the images and sketchmap will be displayed.
    ''' </summary>
    Public Shared Property TriViewFrame4Mode() As String
        Get
            Return GetStringSetting("TriViewFrame4Mode", m_TriViewFrame4Mode)
        End Get
        Set(ByVal value As String)
            SetStringSetting("TriViewFrame4Mode", m_TriViewFrame4Mode, value)
        End Set
    End Property
    ''' <summary>
    ''' The mode the images and sketchmap will be displayed.
    ''' </summary>
    Public Shared Property TriViewFrame5Mode() As String
        Get
            Return GetStringSetting("TriViewFrame5Mode", m_TriViewFrame5Mode)
        End Get
        Set(ByVal value As String)
            SetStringSetting("TriViewFrame5Mode", m_TriViewFrame5Mode, value)
        End Set
    End Property
    ''' <summary>
    ''' The mode the images and sketchmap will be displayed.
    ''' </summary>
    Public Shared Property TetraViewFrame1Mode() As String
        Get
            Return GetStringSetting("TetraViewFrame1Mode", m_TetraViewFrame1Mode)
        End Get
        Set(ByVal value As String)
            SetStringSetting("TetraViewFrame1Mode", m_TetraViewFrame1Mode, value)
        End Set
    End Property
    ''' <summary>
    ''' The mode the images and sketchmap will be displayed.
    ''' </summary>
    Public Shared Property TetraViewFrame2Mode() As String
        Get
            Return GetStringSetting("TetraViewFrame2Mode", m_TetraViewFrame2Mode)
        End Get
        Set(ByVal value As String)
            SetStringSetting("TetraViewFrame2Mode", m_TetraViewFrame2Mode, value)
        End Set
    End Property

    ''' <summary>
    ''' The mode the images and sketchmap will be displayed.
    ''' </summary>
    Public Shared Property TetraViewFrame4Mode() As String
        Get
            Return GetStringSetting("TetraViewFrame4Mode", m_TetraViewFrame4Mode)
        End Get
        Set(ByVal value As String)
            SetStringSetting("TetraViewFrame4Mode", m_TetraViewFrame4Mode, value)
        End Set
    End Property
    ''' <summary>
    ''' The mode the images and sketchmap will be displayed.
    ''' </summary>
    Public Shared Property TetraViewFrame5Mode() As String
        Get
            Return GetStringSetting("TetraViewFrame5Mode", m_TetraViewFrame5Mode)
        End Get
        Set(ByVal value As String)
            SetStringSetting("TetraViewFrame5Mode", m_TetraViewFrame5Mode, value)
        End Set
    End Property

    ''' <summary>
    ''' The mode the images and sketchmap will be displayed.
    ''' </summary>
    Public Shared Property PentaViewFrame1Mode() As String
        Get
            Return GetStringSetting("PentaViewFrame1Mode", m_PentaViewFrame1Mode)
        End Get
        Set(ByVal value As String)
            SetStringSetting("PentaViewFrame1Mode", m_PentaViewFrame1Mode, value)
        End Set
    End Property
    ''' <summary>
    ''' The mode the images and sketchmap will be displayed.
    ''' </summary>
    Public Shared Property PentaViewFrame2Mode() As String
        Get
            Return GetStringSetting("PentaViewFrame2Mode", m_PentaViewFrame2Mode)
        End Get
        Set(ByVal value As String)
            SetStringSetting("PentaViewFrame2Mode", m_PentaViewFrame2Mode, value)
        End Set
    End Property

    ''' <summary>
    ''' The mode the images and sketchmap will be displayed.
    ''' </summary>
    Public Shared Property PentaViewFrame3Mode() As String
        Get
            Return GetStringSetting("PentaViewFrame3Mode", m_PentaViewFrame3Mode)
        End Get
        Set(ByVal value As String)
            SetStringSetting("PentaViewFrame3Mode", m_PentaViewFrame3Mode, value)
        End Set
    End Property
    ''' <summary>
    ''' The mode the images and sketchmap will be displayed.
    ''' </summary>
    Public Shared Property PentaViewFrame4Mode() As String
        Get
            Return GetStringSetting("PentaViewFrame4Mode", m_PentaViewFrame4Mode)
        End Get
        Set(ByVal value As String)
            SetStringSetting("PentaViewFrame4Mode", m_PentaViewFrame4Mode, value)
        End Set
    End Property
    ''' <summary>
    ''' The mode the images and sketchmap will be displayed.
    ''' </summary>
    Public Shared Property PentaViewFrame5Mode() As String
        Get
            Return GetStringSetting("PentaViewFrame5Mode", m_PentaViewFrame5Mode)
        End Get
        Set(ByVal value As String)
            SetStringSetting("PentaViewFrame5Mode", m_PentaViewFrame5Mode, value)
        End Set
    End Property

    ''' <summary>
    ''' The zoom level the images and sketchmap will be displayed.
    ''' </summary>
    Public Shared Property MonoViewFrame3Zoom() As Integer
        Get
            ' No range check is done, so any text that converts to an Integer is returned.
            ' Every frame's zoom defaults to 18.
            Return GetIntegerSetting("MonoViewFrame3Zoom", m_MonoViewFrame3Zoom)
        End Get
        Set(ByVal value As Integer)
            SetIntegerSetting("MonoViewFrame3Zoom", m_MonoViewFrame3Zoom, value)
        End Set
    End Property
    ''' <summary>
    ''' The zoom level the images and sketchmap will be displayed.
    ''' </summary>
    Public Shared Property DualViewFrame1Zoom() As Integer
        Get
            Return GetIntegerSetting("DualViewFrame1Zoom", m_DualViewFrame1Zoom)
        End Get
        Set(ByVal value As Integer)
            SetIntegerSetting("DualViewFrame1Zoom", m_DualViewFrame1Zoom, value)
        End Set
    End Property
    ''' <summary>
    ''' The zoom level the images and sketchmap will be displayed.
    ''' </summary>
    Public Shared Property DualViewFrame3Zoom() As Integer
        Get
            Return GetIntegerSetting("DualViewFrame3Zoom", m_DualViewFrame3Zoom)
        End Get
        Set(ByVal value As Integer)
            SetIntegerSetting("DualViewFrame3Zoom", m_DualViewFrame3Zoom, value)
        End Set
    End Property
    ''' <summary>
    ''' The zoom level the images and sketchmap will be displayed.
    ''' </summary>
    Public Shared Property TriViewFrame3Zoom() As Integer
        Get
            Return GetIntegerSetting("TriViewFrame3Zoom", m_TriViewFrame3Zoom)
        End Get
        Set(ByVal value As Integer)
            SetIntegerSetting("TriViewFrame3Zoom", m_TriViewFrame3Zoom, value)
        End Set
    End Property
    ''' <summary>
    ''' The zoom level the images and sketchmap will be displayed.
    ''' </summary>
    Public Shared Property TriViewFrame4Zoom() As Integer
        Get
            Return GetIntegerSetting("TriViewFrame4Zoom", m_TriViewFrame4Zoom)
        End Get
        Set(ByVal value As Integer)
            SetIntegerSetting("TriViewFrame4Zoom", m_TriViewFrame4Zoom, value)
        End Set
    End Property
    ''' <summary>
    ''' The zoom level the images and sketchmap will be displayed.
    ''' </summary>
    Public Shared Property TriViewFrame5Zoom() As Integer
        Get
            Return GetIntegerSetting("TriViewFrame5Zoom", m_TriViewFrame5Zoom)
        End Get
        Set(ByVal value As Integer)
            SetIntegerSetting("TriViewFrame5Zoom", m_TriViewFrame5Zoom, value)
        End Set
    End Property
    ''' <summary>
    ''' The zoom level the images and sketchmap will be displayed.
    ''' </summary>
    Public Shared Property TetraViewFrame1Zoom() As Integer
        Get
            Return GetIntegerSetting("TetraViewFrame1Zoom", m_TetraViewFrame1Zoom)
        End Get
        Set(ByVal value As Integer)
            SetIntegerSetting("TetraViewFrame1Zoom", m_TetraViewFrame1Zoom, value)
        End Set
    End Property
    ''' <summary>
    ''' The zoom level the images and sketchmap will be displayed.
    ''' </summary>
    Public Shared Property TetraViewFrame2Zoom() As Integer
        Get
            Return GetIntegerSetting("TetraViewFrame2Zoom", m_TetraViewFrame2Zoom)
        End Get
        Set(ByVal value As Integer)
            SetIntegerSetting("TetraViewFrame2Zoom", m_TetraViewFrame2Zoom, value)
        End Set
    End Property
    ''' <summary>
    ''' The zoom level the images and sketchmap will be displayed.
    ''' </summary>
    Public Shared Property TetraViewFrame4Zoom() As Integer
        Get
            Return GetIntegerSetting("TetraViewFrame4Zoom", m_TetraViewFrame4Zoom)
        End Get
        Set(ByVal value As Integer)
            SetIntegerSetting("TetraViewFrame4Zoom", m_TetraViewFrame4Zoom, value)
        End Set
    End Property
    ''' <summary>
    ''' The zoom level the images and sketchmap will be displayed.
    ''' </summary>
    Public Shared Property TetraViewFrame5Zoom() As Integer
        Get
            Return GetIntegerSetting("TetraViewFrame5Zoom", m_TetraViewFrame5Zoom)
        End Get
        Set(ByVal value As Integer)
            SetIntegerSetting("TetraViewFrame5Zoom", m_TetraViewFrame5Zoom, value)
        End Set
    End Property
    ''' <summary>
    ''' The zoom level the images and sketchmap will be displayed.
    ''' </summary>
    Public Shared Property PentaViewFrame1Zoom() As Integer
        Get
            Return GetIntegerSetting("PentaViewFrame1Zoom", m_PentaViewFrame1Zoom)
        End Get
        Set(ByVal value As Integer)
            SetIntegerSetting("PentaViewFrame1Zoom", m_PentaViewFrame1Zoom, value)
        End Set
    End Property
    ''' <summary>
    ''' The zoom level the images and sketchmap will be displayed.
    ''' </summary>
    Public Shared Property PentaViewFrame2Zoom() As Integer
        Get
            Return GetIntegerSetting("PentaViewFrame2Zoom", m_PentaViewFrame2Zoom)
        End Get
        Set(ByVal value As Integer)
            SetIntegerSetting("PentaViewFrame2Zoom", m_PentaViewFrame2Zoom, value)
        End Set
    End Property

    ''' <summary>
    ''' The zoom level the images and sketchmap will be displayed.
    ''' </summary>
    Public Shared Property PentaViewFrame3Zoom() As Integer
        Get
            Return GetIntegerSetting("PentaViewFrame3Zoom", m_PentaViewFrame3Zoom)
        End Get
        Set(ByVal value As Integer)
            SetIntegerSetting("PentaViewFrame3Zoom", m_PentaViewFrame3Zoom, value)
        End Set
    End Property

    ''' <summary>
    ''' The zoom level the images and sketchmap will be displayed.
    ''' </summary>
    Public Shared Property PentaViewFrame4Zoom() As Integer
        Get
            Return GetIntegerSetting("PentaViewFrame4Zoom", m_PentaViewFrame4Zoom)
        End Get
        Set(ByVal value As Integer)
            SetIntegerSetting("PentaViewFrame4Zoom", m_PentaViewFrame4Zoom, value)
        End Set
    End Property
    ''' <summary>
    ''' The zoom level the images and sketchmap will be displayed.
    ''' </summary>
    Public Shared Property PentaViewFrame5Zoom() As Integer
        Get
            Return GetIntegerSetting("PentaViewFrame5Zoom", m_PentaViewFrame5Zoom)
        End Get
        Set(ByVal value As Integer)
            SetIntegerSetting("PentaViewFrame5Zoom", m_PentaViewFrame5Zoom, value)
        End Set
    End Property


    ''' <summary>
    ''' The ESPG code for the GIS projection to be used during the measuring
    ''' </summary>
    Public Shared Property GISProjectionEPSG() As Integer
        Get
            Return GetIntegerSetting("GISProjectionEPSG", m_GISProjectionEPSG)
        End Get
        Set(ByVal value As Integer)
            SetIntegerSetting("GISProjectionEPSG", m_GISProjectionEPSG, value)
        End Set
    End Property
    ''' <summary>
    ''' The Name of the GIS projection to be used during the measuring
    ''' </summary>
    Public Shared Property GISProjectionName() As String
        Get
            Return GetStringSetting("GISProjectionName", m_GISProjectionName)
        End Get
        Set(ByVal value As String)
            SetStringSetting("GISProjectionName", m_GISProjectionName, value)
        End Set
    End Property
    ''' <summary>
    ''' The Parameters string of the GIS projection to be used during the measuring
    ''' </summary>
    Public Shared Property GISProjectionParams() As String
        Get
            Return GetStringSetting("GISProjectionParams", m_GISProjectionParams)
        End Get
        Set(ByVal value As String)
            SetStringSetting("GISProjectionParams", m_GISProjectionParams, value)
        End Set
    End Property


    ''' <summary>
    ''' The default is 0.0, and the value is stored through the culture-dependent Double path,
    ''' the same as LastY.
    ''' </summary>
    Public Shared Property LastX() As Double
        Get
            Return GetDoubleSetting("LastX", m_LastX)
        End Get
        Set(ByVal value As Double)
            SetDoubleSetting("LastX", m_LastX, value)
        End Set
    End Property


    Public Shared Property LastY() As Double
        Get
            Return GetDoubleSetting("LastY", m_LastY)
        End Get
        Set(ByVal value As Double)
            SetDoubleSetting("LastY", m_LastY, value)
        End Set
    End Property
    ''' <summary>
    ''' The loglevel at which logging takes place
    ''' </summary>
    Public Shared Property LogLevel() As String
        Get
            Return GetStringSetting("LogLevel", m_LogLevel)
        End Get
        Set(ByVal value As String)
            SetStringSetting("LogLevel", m_LogLevel, value)
        End Set
    End Property


    ''' <summary>
    ''' This is free text with no format enforced here. An empty value falls back to the field.
    ''' </summary>
    Public Shared Property EPSGMostUsed() As String
        Get
            Return GetStringSetting("EPSGMostUsed", m_EPSGMostUsed)
        End Get
        Set(ByVal value As String)
            SetStringSetting("EPSGMostUsed", m_EPSGMostUsed, value)
        End Set
    End Property
    'filters for baselayers
    Public Shared Property BaseLayersDateFilter1() As String
        Get
            Return GetStringSetting("BaseLayersDateFilter1", m_BaseLayersDateFilter1)
        End Get
        Set(ByVal value As String)
            SetStringSetting("BaseLayersDateFilter1", m_BaseLayersDateFilter1, value)
        End Set
    End Property
    Public Shared Property BaseLayersDateFilter2() As String
        Get
            Return GetStringSetting("BaseLayersDateFilter2", m_BaseLayersDateFilter2)
        End Get
        Set(ByVal value As String)
            SetStringSetting("BaseLayersDateFilter2", m_BaseLayersDateFilter2, value)
        End Set
    End Property

    Public Shared Property BaseLayersDateFilter3() As String
        Get
            Return GetStringSetting("BaseLayersDateFilter3", m_BaseLayersDateFilter3)
        End Get
        Set(ByVal value As String)
            SetStringSetting("BaseLayersDateFilter3", m_BaseLayersDateFilter3, value)
        End Set
    End Property

    Public Shared Property BaseLayersDateFilter4() As String
        Get
            Return GetStringSetting("BaseLayersDateFilter4", m_BaseLayersDateFilter4)
        End Get
        Set(ByVal value As String)
            SetStringSetting("BaseLayersDateFilter4", m_BaseLayersDateFilter4, value)
        End Set
    End Property

    Public Shared Property BaseLayersDateFilter5() As String
        Get
            Return GetStringSetting("BaseLayersDateFilter5", m_BaseLayersDateFilter5)
        End Get
        Set(ByVal value As String)
            SetStringSetting("BaseLayersDateFilter5", m_BaseLayersDateFilter5, value)
        End Set
    End Property

    ''' <summary>
    ''' Suffixes 1 to 5 each have their own key and their own default. Nothing here ties a
    ''' suffix to a particular layout.
    ''' </summary>
    Public Shared Property Synchronized1() As Boolean
        Get
            Return GetBooleanSetting("Synchronized1", m_Synchronized1)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanSetting("Synchronized1", m_Synchronized1, value)
        End Set
    End Property

    Public Shared Property Synchronized2() As Boolean
        Get
            Return GetBooleanSetting("Synchronized2", m_Synchronized2)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanSetting("Synchronized2", m_Synchronized2, value)
        End Set
    End Property

    Public Shared Property Synchronized3() As Boolean
        Get
            Return GetBooleanSetting("Synchronized3", m_Synchronized3)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanSetting("Synchronized3", m_Synchronized3, value)
        End Set
    End Property

    Public Shared Property Synchronized4() As Boolean
        Get
            Return GetBooleanSetting("Synchronized4", m_Synchronized4)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanSetting("Synchronized4", m_Synchronized4, value)
        End Set
    End Property

    Public Shared Property Synchronized5() As Boolean
        Get
            Return GetBooleanSetting("Synchronized5", m_Synchronized5)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanSetting("Synchronized5", m_Synchronized5, value)
        End Set
    End Property

    Public Shared Property BaseLayers1() As String
        Get
            Return GetStringSetting("BaseLayers1", m_BaseLayers1)
        End Get
        Set(ByVal value As String)
            SetStringSetting("BaseLayers1", m_BaseLayers1, value)
        End Set
    End Property

    Public Shared Property BaseLayers2() As String
        Get
            Return GetStringSetting("BaseLayers2", m_BaseLayers2)
        End Get
        Set(ByVal value As String)
            SetStringSetting("BaseLayers2", m_BaseLayers2, value)
        End Set
    End Property

    Public Shared Property BaseLayers3() As String
        Get
            Return GetStringSetting("BaseLayers3", m_BaseLayers3)
        End Get
        Set(ByVal value As String)
            SetStringSetting("BaseLayers3", m_BaseLayers3, value)
        End Set
    End Property

    Public Shared Property BaseLayers4() As String
        Get
            Return GetStringSetting("BaseLayers4", m_BaseLayers4)
        End Get
        Set(ByVal value As String)
            SetStringSetting("BaseLayers4", m_BaseLayers4, value)
        End Set
    End Property

    Public Shared Property BaseLayers5() As String
        Get
            Return GetStringSetting("BaseLayers5", m_BaseLayers5)
        End Get
        Set(ByVal value As String)
            SetStringSetting("BaseLayers5", m_BaseLayers5, value)
        End Set
    End Property

    Public Shared Property TiledOverlayLayers1() As String
        Get
            Return GetStringSetting("TiledOverlayLayers1", m_TiledOverlayLayers1)
        End Get
        Set(ByVal value As String)
            SetStringSetting("TiledOverlayLayers1", m_TiledOverlayLayers1, value)
        End Set
    End Property

    Public Shared Property TiledOverlayLayers2() As String
        Get
            Return GetStringSetting("TiledOverlayLayers2", m_TiledOverlayLayers2)
        End Get
        Set(ByVal value As String)
            SetStringSetting("TiledOverlayLayers2", m_TiledOverlayLayers2, value)
        End Set
    End Property

    Public Shared Property TiledOverlayLayers3() As String
        Get
            Return GetStringSetting("TiledOverlayLayers3", m_TiledOverlayLayers3)
        End Get
        Set(ByVal value As String)
            SetStringSetting("TiledOverlayLayers3", m_TiledOverlayLayers3, value)
        End Set
    End Property

    Public Shared Property TiledOverlayLayers4() As String
        Get
            Return GetStringSetting("TiledOverlayLayers4", m_TiledOverlayLayers4)
        End Get
        Set(ByVal value As String)
            SetStringSetting("TiledOverlayLayers4", m_TiledOverlayLayers4, value)
        End Set
    End Property

    Public Shared Property TiledOverlayLayers5() As String
        Get
            Return GetStringSetting("TiledOverlayLayers5", m_TiledOverlayLayers5)
        End Get
        Set(ByVal value As String)
            SetStringSetting("TiledOverlayLayers5", m_TiledOverlayLayers5, value)
        End Set
    End Property

    Public Shared Property TiledOverlayLayersDateFilter1() As String
        Get
            Return GetStringSetting("TiledOverlayLayersDateFilter1", m_TiledOverlayLayersDateFilter1)
        End Get
        Set(ByVal value As String)
            SetStringSetting("TiledOverlayLayersDateFilter1", m_TiledOverlayLayersDateFilter1, value)
        End Set
    End Property

    Public Shared Property TiledOverlayLayersDateFilter2() As String
        Get
            Return GetStringSetting("TiledOverlayLayersDateFilter2", m_TiledOverlayLayersDateFilter2)
        End Get
        Set(ByVal value As String)
            SetStringSetting("TiledOverlayLayersDateFilter2", m_TiledOverlayLayersDateFilter2, value)
        End Set
    End Property

    Public Shared Property TiledOverlayLayersDateFilter3() As String
        Get
            Return GetStringSetting("TiledOverlayLayersDateFilter3", m_TiledOverlayLayersDateFilter3)
        End Get
        Set(ByVal value As String)
            SetStringSetting("TiledOverlayLayersDateFilter3", m_TiledOverlayLayersDateFilter3, value)
        End Set
    End Property

    Public Shared Property TiledOverlayLayersDateFilter4() As String
        Get
            Return GetStringSetting("TiledOverlayLayersDateFilter4", m_TiledOverlayLayersDateFilter4)
        End Get
        Set(ByVal value As String)
            SetStringSetting("TiledOverlayLayersDateFilter4", m_TiledOverlayLayersDateFilter4, value)
        End Set
    End Property

    Public Shared Property TiledOverlayLayersDateFilter5() As String
        Get
            Return GetStringSetting("TiledOverlayLayersDateFilter5", m_TiledOverlayLayersDateFilter5)
        End Get
        Set(ByVal value As String)
            SetStringSetting("TiledOverlayLayersDateFilter5", m_TiledOverlayLayersDateFilter5, value)
        End Set
    End Property

    Public Shared Property TiledOverlayLayersOrientation1() As String
        Get
            Return GetStringSetting("TiledOverlayLayersOrientation1", m_TiledOverlayLayersOrientation1)
        End Get
        Set(ByVal value As String)
            SetStringSetting("TiledOverlayLayersOrientation1", m_TiledOverlayLayersOrientation1, value)
        End Set
    End Property

    Public Shared Property TiledOverlayLayersOrientation2() As String
        Get
            Return GetStringSetting("TiledOverlayLayersOrientation2", m_TiledOverlayLayersOrientation2)
        End Get
        Set(ByVal value As String)
            SetStringSetting("TiledOverlayLayersOrientation2", m_TiledOverlayLayersOrientation2, value)
        End Set
    End Property

    Public Shared Property TiledOverlayLayersOrientation3() As String
        Get
            Return GetStringSetting("TiledOverlayLayersOrientation3", m_TiledOverlayLayersOrientation3)
        End Get
        Set(ByVal value As String)
            SetStringSetting("TiledOverlayLayersOrientation3", m_TiledOverlayLayersOrientation3, value)
        End Set
    End Property

    Public Shared Property TiledOverlayLayersOrientation4() As String
        Get
            Return GetStringSetting("TiledOverlayLayersOrientation4", m_TiledOverlayLayersOrientation4)
        End Get
        Set(ByVal value As String)
            SetStringSetting("TiledOverlayLayersOrientation4", m_TiledOverlayLayersOrientation4, value)
        End Set
    End Property

    Public Shared Property TiledOverlayLayersOrientation5() As String
        Get
            Return GetStringSetting("TiledOverlayLayersOrientation5", m_TiledOverlayLayersOrientation5)
        End Get
        Set(ByVal value As String)
            SetStringSetting("TiledOverlayLayersOrientation5", m_TiledOverlayLayersOrientation5, value)
        End Set
    End Property

#End Region

#Region "Private Methods"
    ''' <summary>
    ''' This is the pattern all Get*Setting helpers share. privateVar is both the default and
    ''' the cache. When the registry has nothing usable, the current field value is written back
    ''' so the key is filled in for the next time. When the registry has a value, the field is
    ''' updated to it. The field is always what gets returned, so after any get the field
    ''' matches the result. As a consequence, every property get opens the registry, and it may
    ''' also write to it.
    ''' </summary>
    Private Shared Function GetStringSetting(ByVal keyname As String, ByRef privateVar As String) As String
        Dim val As String = ReadSetting(keyname)
        ' Only a missing or empty value ends up here. Any non-empty text is accepted as it is,
        ' because a string needs no parsing.
        If val Is Nothing Then
            SaveSetting(keyname, privateVar)
        Else
            privateVar = val
        End If
        Return privateVar
    End Function
    Private Shared Sub SetStringSetting(ByVal keyname As String, ByRef privateVar As String, ByVal value As String)
        privateVar = value
        SaveSetting(keyname, privateVar)
    End Sub
    ''' <summary>
    ''' An unparsable value is not left in place; it is overwritten with the current field
    ''' value, so a bad entry is repaired on the first read. For example, "maybe" stored for
    ''' PrintShootDate is replaced by "False" in a fresh process.
    ''' </summary>
    Private Shared Function GetBooleanSetting(ByVal keyname As String, ByRef privateVar As Boolean) As Boolean
        Dim val As String = ReadSetting(keyname)
        If val Is Nothing Then
            SaveSetting(keyname, privateVar.ToString())
        Else
            Dim success As Boolean = False
            Dim result As Boolean = ConvertToBoolean(val, success)
            If Not success Then
                SaveSetting(keyname, privateVar.ToString())
            Else
                privateVar = result
            End If
        End If
        Return privateVar
    End Function
    Private Shared Sub SetBooleanSetting(ByVal keyname As String, ByRef privateVar As Boolean, ByVal value As Boolean)
        privateVar = value
        ' Boolean.ToString writes "True" or "False", which ConvertToBoolean reads back.
        SaveSetting(keyname, privateVar.ToString())
    End Sub
    ''' <summary>
    ''' This repairs bad entries the same way the Boolean version does. Text that CType cannot
    ''' turn into an Integer fails the conversion and is replaced by the field value. That
    ''' includes out-of-range numbers such as "3000000000".
    ''' </summary>
    Private Shared Function GetIntegerSetting(ByVal keyname As String, ByRef privateVar As Integer) As Integer
        Dim val As String = ReadSetting(keyname)
        If val Is Nothing Then
            SaveSetting(keyname, privateVar.ToString())
        Else
            Dim success As Boolean = False
            Dim result As Integer = ConvertToInteger(val, success)
            If Not success Then
                SaveSetting(keyname, privateVar.ToString())
            Else
                privateVar = result
            End If
        End If
        Return privateVar
    End Function
    Private Shared Sub SetIntegerSetting(ByVal keyname As String, ByRef privateVar As Integer, ByVal value As Integer)
        privateVar = value
        SaveSetting(keyname, privateVar.ToString())
    End Sub

    ''' <summary>
    ''' This repairs bad entries the same way the Boolean version does. A successful parse is
    ''' taken without any range check, so any Double, negative or very large, is returned to the
    ''' caller.
    ''' </summary>
    Private Shared Function GetDoubleSetting(ByVal keyname As String, ByRef privateVar As Double) As Double
        Dim val As String = ReadSetting(keyname)
        If val Is Nothing Then
            SaveSetting(keyname, privateVar.ToString())
        Else
            Dim success As Boolean = False
            Dim result As Double = ConvertToDouble(val, success)
            If Not success Then
                SaveSetting(keyname, privateVar.ToString())
            Else
                privateVar = result
            End If
        End If
        Return privateVar
    End Function
    Private Shared Sub SetDoubleSetting(ByVal keyname As String, ByRef privateVar As Double, ByVal value As Double)
        privateVar = value
        ' The text written here is culture-dependent, in the same way ConvertToDouble reads
        ' it.
        SaveSetting(keyname, privateVar.ToString())
    End Sub
#End Region
    ''' <summary>
    ''' Returns Nothing in four cases: the key HKCU\Software\FentafenMIVOLOR\Plugins does not
    ''' exist, the value does not exist, the value's text is empty, or any exception is raised
    ''' while reading. Callers treat all four as "not set". This means an empty string can never
    ''' be read back as a stored value, and a setting saved as "" falls back to its field on the
    ''' next read.
    ''' </summary>
    Private Shared Function ReadSetting(ByVal keyname As String) As String
        ' try to find the specific keyname in the CurrentUser sub key 
        Dim result As String
        Try
            Dim userRoot As RegistryKey = Registry.CurrentUser
            ' Opened read-only. A missing key is not created here; only SaveSetting creates
            ' it.
            Dim appKey As RegistryKey = userRoot.OpenSubKey("Software\FentafenMIVOLOR\Plugins", False)

            ' When the key does not exist yet, no read is attempted, and the caller falls back
            ' to its field.
            If Not (appKey Is Nothing) Then
                ' Passing String.Empty as the default turns a missing value into the empty
                ' case tested below, so one check covers both. Whatever registry type the
                ' value has, it is turned into text with ToString before any conversion.
                Dim value As String = appKey.GetValue(keyname, String.Empty).ToString()
                appKey.Close()
                If value <> String.Empty Then
                    result = value
                    Return result
                End If
            End If
        Catch
        End Try

        Return Nothing

    End Function
    ''' <summary>
    ''' Writes val as a string value under the same key, creating the key first if it does not
    ''' exist. Every exception is swallowed, so the caller cannot tell whether the write landed.
    ''' The Set*Setting helpers update their field before calling this. If the write fails, the
    ''' next get still prefers the old registry text, and it returns the new field value only
    ''' when nothing usable is stored.
    ''' </summary>
    Private Shared Sub SaveSetting(ByVal keyname As String, ByVal val As String)
        Try
            Dim userRoot As RegistryKey = Registry.CurrentUser
            Dim appKey As RegistryKey = userRoot.OpenSubKey("Software\FentafenMIVOLOR\Plugins", True)

            If appKey Is Nothing Then
                appKey = userRoot.CreateSubKey("Software\FentafenMIVOLOR\Plugins")
            End If

            ' SetValue with a String argument stores a REG_SZ value. That is why every typed
            ' setting goes through ToString before reaching this point.
            appKey.SetValue(keyname, val)
            appKey.Close()
        Catch
        End Try
    End Sub
#Region "Conversion Methods"
    ''' <summary>
    ''' success reports whether the text converted; on failure the returned False means nothing
    ''' and must be ignored. CType from String follows Visual Basic conversion rules. It accepts
    ''' "True" and "False" regardless of letter case, and it also accepts numeric text, where
    ''' zero gives False and any other number gives True.
    ''' </summary>
    Private Shared Function ConvertToBoolean(ByVal stringValue As String, ByRef success As Boolean) As Boolean
        success = False
        Dim result As Boolean = False
        Try
            result = CType(stringValue, Boolean)
            success = True
        Catch
        End Try
        Return result
    End Function
    ''' <summary>
    ''' CType from String parses the text as a number and rounds fractional values to the
    ''' nearest integer, with halves going to the even neighbour. For example, "18.6" gives 19
    ''' and "18.5" gives 18.
    ''' </summary>
    Private Shared Function ConvertToInteger(ByVal stringValue As String, ByRef success As Boolean) As Integer
        success = False
        Dim result As Integer = 0
        Try
            result = CType(stringValue, Integer)
            success = True
        Catch
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Parsing follows the current culture, and so does Double.ToString in SetDoubleSetting.
    ''' The stored text therefore round-trips only while the decimal separator stays the same;
    ''' for example, "33.5" written under one culture may parse differently under another.
    ''' </summary>
    Private Shared Function ConvertToDouble(ByVal stringValue As String, ByRef success As Boolean) As Double
        success = False
        Dim result As Double = 0
        Try
            result = CType(stringValue, Double)
            success = True
        Catch
        End Try
        Return result
    End Function
#End Region

End Class

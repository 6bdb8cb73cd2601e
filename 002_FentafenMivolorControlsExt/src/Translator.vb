Namespace Global.Fentafen.Mivolor.Controls

    ''' <summary>
    ''' The languages of the user interface, numbered in the order of the language list in the
    ''' settings dialog, the same as the part's own Language.
    ''' </summary>
    Public Enum Language
        ''' <summary>
        ''' en is 0, which is the default of any Language variable never assigned and the value
        ''' Translator.Language starts with, so an unset language reads as English.
        ''' </summary>
        en = 0
        ''' <summary>
        ''' Each member carries its number explicitly, so the numbers stay tied to the positions in
        ''' the settings dialog's list even if members are reordered here; a new language needs the
        ''' next free number, 11, and the matching list position.
        ''' </summary>
        es = 1
        de = 2
        fr = 3
        it = 4
        nl = 5
        pt = 6
        da = 7
        ''' <summary>
        ''' no is an ordinary identifier in Visual Basic rather than a keyword, so it needs no
        ''' square brackets.
        ''' </summary>
        no = 8
        fi = 9
        ''' <summary>
        ''' ro = 10 is the highest member; Visual Basic still converts a larger Integer to Language
        ''' without error, giving a value that names no member.
        ''' </summary>
        ro = 10
    End Enum

    ''' <summary>
    ''' The captions and messages of the dialogs, one shared property per text. Each text is the
    ''' English one that the dialog's designer shows; no other language has its texts yet, so every
    ''' Language reads the English text.
    ''' </summary>
    Public Class Translator

        ''' <summary>
        ''' The language that the dialogs show; they change their captions when it is not English.
        ''' </summary>
        Public Shared Property Language As Global.Fentafen.Mivolor.Controls.Language = Global.Fentafen.Mivolor.Controls.Language.en

        ''' <summary>
        ''' The numbered name holds a message rather than a caption. Each Shared ReadOnly
        ''' auto-property is fixed at its initializer, so a text can only be changed by editing it
        ''' here.
        ''' </summary>
        Public Shared ReadOnly Property CoordinateForm1 As String = "The value is not a number."
        Public Shared ReadOnly Property CoordinateFormbtnCancel As String = "Cancel"
        Public Shared ReadOnly Property CoordinateFormbtnOK As String = "OK"
        Public Shared ReadOnly Property CoordinateFormbtnSelectProj As String = "Select..."
        Public Shared ReadOnly Property CoordinateFormCaption As String = "Go to coordinate"
        Public Shared ReadOnly Property CoordinateFormlabel1 As String = "X or Longitude:"
        Public Shared ReadOnly Property CoordinateFormlabel2 As String = "Y or Latitude:"

        ''' <summary>
        ''' Names the file that ProjectionForm reads beside the assembly, where File.ReadAllLines
        ''' throws when it is absent. Each doubled quote in the literal gives one quote character,
        ''' and the two spaces after the period are part of the text.
        ''' </summary>
        Public Shared ReadOnly Property OptionsForm4 As String = "Required file ""epsg"" was missing.  The application will not work properly without this file."

        ''' <summary>
        ''' ProxySettingsForm and SettingsForm each have their own copies of shared texts such as
        ''' Cancel, Address:, User:, Password: and the two proxy choices. Each form reads only its
        ''' own property, so editing one leaves the other unchanged.
        ''' </summary>
        Public Shared ReadOnly Property ProxySettingsFormbtnCancel As String = "Cancel"
        Public Shared ReadOnly Property ProxySettingsFormbtnOK As String = "OK"
        Public Shared ReadOnly Property ProxySettingsFormrdoProxyNone As String = "Dont´t use a proxy server"
        Public Shared ReadOnly Property ProxySettingsFormrdoProxyPrivate As String = "Use a private proxy server"
        ''' <summary>
        ''' This one is named Title where CoordinateForm's is named Caption; callers reach each text
        ''' only by its exact name.
        ''' </summary>
        Public Shared ReadOnly Property ProxySettingsFormTitle As String = "Proxy settings"
        Public Shared ReadOnly Property ProxySettingsFormtxtAddress As String = "Address:"
        Public Shared ReadOnly Property ProxySettingsFormtxtPassword As String = "Password:"
        Public Shared ReadOnly Property ProxySettingsFormtxtUser As String = "User:"

        ''' <summary>
        ''' Within each form's group the properties run in alphabetical order of name, not in the
        ''' order the dialog shows them.
        ''' </summary>
        Public Shared ReadOnly Property SettingsFormAddDatasource As String = "Add Datasource"
        Public Shared ReadOnly Property SettingsFormAddress As String = "Address:"
        Public Shared ReadOnly Property SettingsFormBrowse As String = "Browse..."
        Public Shared ReadOnly Property SettingsFormCachefolder As String = "Cache folder to store temporary images:"
        Public Shared ReadOnly Property SettingsFormCancel As String = "Cancel"
        Public Shared ReadOnly Property SettingsFormColumnforareas As String = "Column for areas:"
        Public Shared ReadOnly Property SettingsFormColumnforbearings As String = "Column for bearings:"
        Public Shared ReadOnly Property SettingsFormColumnfordistances As String = "Column for distances:"
        Public Shared ReadOnly Property SettingsFormColumnforelevations As String = "Column for elevations:"
        Public Shared ReadOnly Property SettingsFormColumnforXcoords As String = "Column for X coords:"
        Public Shared ReadOnly Property SettingsFormColumnforYcoords As String = "Column for Y coords:"
        Public Shared ReadOnly Property SettingsFormCurrentloaded As String = "Current loaded datasources"
        Public Shared ReadOnly Property SettingsFormDatasourcepriority As String = "Datasource priority"
        ''' <summary>
        ''' Same text as ProxySettingsFormrdoProxyNone, but a separate property that changes on its
        ''' own.
        ''' </summary>
        Public Shared ReadOnly Property SettingsFormDontuse As String = "Dont´t use a proxy server"
        Public Shared ReadOnly Property SettingsFormFasterobliqueoverlays As String = "Faster oblique overlays using interpolation"
        Public Shared ReadOnly Property SettingsFormFeet As String = "Feet"
        Public Shared ReadOnly Property SettingsFormFentafenLocal As String = "Fentafen Local Library"
        Public Shared ReadOnly Property SettingsFormFentafenMIVOLOR As String = "FentafenMIVOLOR"
        Public Shared ReadOnly Property SettingsFormFentafenMIVOLORConnection As String = "FentafenMIVOLOR Connection"
        Public Shared ReadOnly Property SettingsFormFentafenMIVOLORDatasources As String = "FentafenMIVOLOR Datasources"
        Public Shared ReadOnly Property SettingsFormFentafenSHOT As String = "FentafenSHOT"
        ''' <summary>
        ''' The name and the text differ; the dialog shows the text while callers bind by name, so
        ''' the text can change without touching any caller.
        ''' </summary>
        Public Shared ReadOnly Property SettingsFormFentafenURBEXGIS As String = "FentafenMivolor GIS Plugin Settings"
        Public Shared ReadOnly Property SettingsFormGeneralsettings As String = "General settings"
        ''' <summary>
        ''' These three texts read as one set of coordinate-system choices: the map projection
        ''' chosen in the GIS, spherical Mercator, or WGS84 latitude and longitude.
        ''' </summary>
        Public Shared ReadOnly Property SettingsForminselectedmap As String = "in selected map projection of GIS"
        Public Shared ReadOnly Property SettingsForminSphericalMercator As String = "in Spherical Mercator projection"
        Public Shared ReadOnly Property SettingsForminWGS84 As String = "in WGS84 Lat/Lon"
        Public Shared ReadOnly Property SettingsFormLanguage As String = "Language"
        Public Shared ReadOnly Property SettingsFormLibrarypath As String = "Library path"
        Public Shared ReadOnly Property SettingsFormLinking As String = "Linking"
        Public Shared ReadOnly Property SettingsFormLinkingtoGIS As String = "Linking to GIS settings"
        Public Shared ReadOnly Property SettingsFormManagelicenses As String = "Manage licenses..."
        ''' <summary>
        ''' Feet and Meters fall under this heading as the two unit texts.
        ''' </summary>
        Public Shared ReadOnly Property SettingsFormMeasurementunits As String = "Measurement units"
        Public Shared ReadOnly Property SettingsFormMeters As String = "Meters"
        Public Shared ReadOnly Property SettingsFormOptionsforsaving As String = "Options for saving measurements:"
        Public Shared ReadOnly Property SettingsFormOverlays As String = "Overlays"
        Public Shared ReadOnly Property SettingsFormOverlaySettings As String = "Overlays settings"
        Public Shared ReadOnly Property SettingsFormPassword As String = "Password:"
        Public Shared ReadOnly Property SettingsFormPointsofinterpolation As String = "Points for interpolation:"
        Public Shared ReadOnly Property SettingsFormPrintimageproperties As String = "Print image properties"
        Public Shared ReadOnly Property SettingsFormPrintimagevisibleextent As String = "Print image visible extent"
        Public Shared ReadOnly Property SettingsFormPrintingsettings As String = "Printing settings"
        Public Shared ReadOnly Property SettingsFormPrintmeasurements As String = "Print measurements"
        Public Shared ReadOnly Property SettingsFormPrintshootdate As String = "Print shoot date"
        Public Shared ReadOnly Property SettingsFormProjectioninthemap As String = "Projection in the map of the GIS:"
        Public Shared ReadOnly Property SettingsFormProxysettings As String = "Proxy settings"
        Public Shared ReadOnly Property SettingsFormSaveChanges As String = "Save changes"
        Public Shared ReadOnly Property SettingsFormSavelocation As String = "Save location measurements"
        Public Shared ReadOnly Property SettingsFormSelectprojection As String = "Select projection..."
        Public Shared ReadOnly Property SettingsFormServer As String = "Server:"
        Public Shared ReadOnly Property SettingsFormSettings As String = "Settings"
        Public Shared ReadOnly Property SettingsFormShowimagetotalextent As String = "Show image total extent"
        Public Shared ReadOnly Property SettingsFormShowvisibleextent As String = "Show visible extent"
        Public Shared ReadOnly Property SettingsFormSynchronize As String = "Synchronize all views"
        Public Shared ReadOnly Property SettingsFormTable As String = "Table:"
        Public Shared ReadOnly Property SettingsFormUseaprivate As String = "Use a private proxy server"
        ''' <summary>
        ''' A text for another form would start a new group, prefixed with that form's name as the
        ''' groups here are.
        ''' </summary>
        Public Shared ReadOnly Property SettingsFormUser As String = "User:"

    End Class

End Namespace

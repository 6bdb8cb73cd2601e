''' <summary>
''' The check that a local library passes before it is opened. The imaging SDK's stand-in
''' refuses every licence.
''' </summary>
<Collection("Registry")>
Public Class LicenseTests

    ''' <summary>
    ''' Each call makes a new, empty folder with a unique name under the temporary path; nothing
    ''' here deletes it.
    ''' </summary>
    Friend Shared Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "mivolor-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' With metadata, the library folder holds metadata/library_info.bdb, which the check needs in
    ''' order to get past MetadataFileNotFound.
    ''' </summary>
    Private Shared Function NewLibrary(ByVal withMetadata As Boolean) As String
        Dim library As String = NewFolder()
        If withMetadata Then
            Directory.CreateDirectory(Path.Combine(library, "metadata"))
            File.WriteAllText(Path.Combine(library, "metadata", "library_info.bdb"), "library")
        End If
        Return library
    End Function

    <Fact>
    Public Sub LoadingLeavesOutALocalLibraryWithoutAValidLicenseAndSaysWhy()
        Dim library As String = NewLibrary(True)
        Directory.CreateDirectory(Preferences.GetDefaultPreferencesPath())
        Dim licenseFile As String = Path.Combine(Preferences.GetDefaultPreferencesPath(), Path.GetFileName(library) & ".bll")
        File.WriteAllText(licenseFile, Path.GetFileName(library) & vbLf)
        UserSettings.Datasources = New Specialized.StringCollection From {
            New Datasource(library).AsEncryptedConnString(), New Datasource("ann", "s3cret").AsEncryptedConnString()}
        Dim loader As New BDataLoader()
        Try
            ' The refusal is reported in exactly one message box, answered with OK; the server
            ' account raises none.
            Using answerer As New ModalAnswerer(DialogResult.OK)
                Datasource.LoadDatasources(loader)
                Assert.Equal(1, answerer.Captions.Count)
                Assert.StartsWith("Fentafen Local Library", answerer.Captions(0))
            End Using
        Finally
            ' The licence file is removed even when an assertion fails, because the preferences
            ' folder is shared with the other tests.
            File.Delete(licenseFile)
        End Try
        Dim opened As List(Of String) = Nothing
        loader.GetDataSources(opened)
        ' Only the server account is opened; the refused library is left out.
        Assert.Equal({"blomurbex3dserver:ann:s3cret"}, opened)
    End Sub

    <Fact>
    Public Sub LibraryCheckTellsWhatIsMissing()
        Assert.Equal(VerifyLicenseResult.PathNotExists, Datasource.VerifyLibraryLicense(Path.Combine(Path.GetTempPath(), "no-such-library")))
        ' An existing folder without the metadata file, and one with the file but no licence, fail
        ' at different steps.
        Assert.Equal(VerifyLicenseResult.MetadataFileNotFound, Datasource.VerifyLibraryLicense(NewLibrary(False)))
        Assert.Equal(VerifyLicenseResult.MissingLicense, Datasource.VerifyLibraryLicense(NewLibrary(True)))
    End Sub

End Class

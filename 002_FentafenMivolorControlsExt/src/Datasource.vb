' Holds the connection details of one data source in one of three shapes: a local library path
' alone, a server with user and password, or a user and password without a server. The
' constructors, the property setters and the Is* predicates keep these shapes apart: setting a
' library clears the server and credentials, and setting any of those clears the library.
' Connection strings are read by the two-argument constructor and written by the three
' As*ConnString methods, with passwords optionally encrypted under a key taken from
' License.GetMachineGUID. Shared members open the saved data sources in a loader after checking
' each local library's license, and turn a failed check into a message for the user.
Imports Fentafen.Mivolor.Licensing

Friend Class Datasource

    ''' <summary>
    ''' None of the four fields is ever Nothing, because each constructor and setter turns Nothing
    ''' into an empty string; the Is* and As* methods treat an empty string as absent.
    ''' </summary>
    Private _server As String = String.Empty
    Private _user As String = String.Empty
    Private _password As String = String.Empty
    Private _lib As String = String.Empty

    ''' <summary>
    ''' Credentials without a server; IsFentafenMivolor is true only when both values are non-empty.
    ''' </summary>
    Public Sub New(ByVal user As String, ByVal password As String)
        If user Is Nothing Then
            _user = String.Empty
        Else
            _user = user
        End If

        If password Is Nothing Then
            _password = String.Empty
        Else
            _password = password
        End If
    End Sub

    ''' <summary>
    ''' Server-style source; IsFentafenShot needs all three values to be non-empty.
    ''' </summary>
    Public Sub New(ByVal server As String, ByVal user As String, ByVal password As String)
        If server Is Nothing Then
            _server = String.Empty
        Else
            _server = server
        End If

        If user Is Nothing Then
            _user = String.Empty
        Else
            _user = user
        End If

        If password Is Nothing Then
            _password = String.Empty
        Else
            _password = password
        End If
    End Sub

    ''' <summary>
    ''' Library-only source; the other three fields stay empty, so IsFentafenLib holds for any
    ''' non-empty path.
    ''' </summary>
    Public Sub New(ByVal locallib As String)
        If locallib Is Nothing Then
            _lib = String.Empty
        Else
            _lib = locallib
        End If
    End Sub

    ''' <summary>
    ''' Parses a string written by AsSimpleConnString (encrypted False) or by AsEncryptedConnString
    ''' (encrypted True). Nothing, or a string with neither prefix, leaves every field empty.
    ''' </summary>
    Public Sub New(ByVal connString As String, ByVal encrypted As Boolean)
        If connString Is Nothing Then Return

        If connString.StartsWith("blomurbex3dserver:") Then
            Dim tmp As String = String.Empty
            If connString.Contains("@server=") Then
                ' Splitting on the prefix and on both markers, with empty entries removed, leaves
                ' the credentials and the server. For example, prefix followed by
                ' u1:p:q@server=h1@auth=/app/Login@base=/geo gives the pieces u1:p:q and h1.
                Dim arr2() As String = connString.Split(New String() {"blomurbex3dserver:", "@server=", "@auth=/app/Login@base=/geo"}, StringSplitOptions.RemoveEmptyEntries)
                ' Any other count of pieces, such as a string with two server markers, leaves all
                ' fields empty.
                If arr2.Length = 2 Then
                    tmp = arr2(0)
                    ' Without a colon there is no password, and the fields stay empty.
                    If tmp.Contains(":") Then
                        ' The first item is the user and the second the password; the password is
                        ' everything after the first colon.
                        Dim arr3() As String = tmp.Split(New String() {":"}, 2, StringSplitOptions.None)
                        _user = arr3(0)
                        Dim pwd = arr3(1)
                        If encrypted Then
                            ' Uses the same machine-derived key as EncryptPassword.
                            _password = DecryptPassword(pwd)
                        Else
                            _password = pwd
                        End If

                        _server = arr2(1)
                    End If
                End If
            Else
                ' Without a server marker, the remainder holds only the user and the password; for
                ' example, prefix followed by u1:p gives user u1 and password p.
                Dim arr2() As String = connString.Split(New String() {"blomurbex3dserver:"}, StringSplitOptions.RemoveEmptyEntries)
                If arr2.Length = 1 Then
                    tmp = arr2(0)
                    If tmp.Contains(":") Then
                        Dim arr3() As String = tmp.Split(New String() {":"}, 2, StringSplitOptions.None)
                        _user = arr3(0)
                        Dim pwd = arr3(1)
                        If encrypted Then
                            _password = DecryptPassword(pwd)
                        Else
                            _password = pwd
                        End If
                    End If
                End If
            End If

            _lib = String.Empty
        ElseIf connString.StartsWith("blomlib") Then
            ' The library path is everything after the library prefix, so the path may itself
            ' contain colons, such as a drive letter.
            Dim arr2() As String = connString.Split(New String() {"blomlib:"}, StringSplitOptions.RemoveEmptyEntries)
            If arr2.Length = 1 Then
                _server = String.Empty
                _user = String.Empty
                _password = String.Empty
                _lib = arr2(0)
            End If
        End If
    End Sub

    Public Property Server() As String
        Get
            Return _server
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                _server = String.Empty
            Else
                _server = value
            End If

            ' Setting the server, user or password makes this a server-style source, so the
            ' library is dropped to keep IsFentafenLib false.
            _lib = String.Empty
        End Set
    End Property

    Public Property User() As String
        Get
            Return _user
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                _user = String.Empty
            Else
                _user = value
            End If

            _lib = String.Empty
        End Set
    End Property

    Public Property Password() As String
        Get
            Return _password
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                _password = String.Empty
            Else
                _password = value
            End If

            _lib = String.Empty
        End Set
    End Property

    Public Property LocalLib() As String
        Get
            Return _lib
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                _lib = String.Empty
            Else
                _lib = value
            End If

            ' A library source carries no credentials, so they are cleared.
            _server = String.Empty
            _user = String.Empty
            _password = String.Empty
        End Set
    End Property

    ''' <summary>
    ''' True for credentials with neither a server nor a library; a source with a user but no
    ''' password matches none of the three predicates.
    ''' </summary>
    Public Function IsFentafenMivolor() As Boolean
        If _lib <> String.Empty Then Return False
        If _server <> String.Empty Then Return False
        If _user = String.Empty Then Return False
        If _password = String.Empty Then Return False
        Return True
    End Function

    Public Function IsFentafenShot() As Boolean
        If _lib <> String.Empty Then Return False
        If _server = String.Empty Then Return False
        If _user = String.Empty Then Return False
        If _password = String.Empty Then Return False
        Return True
    End Function

    Public Function IsFentafenLib() As Boolean
        If _lib = String.Empty Then Return False
        If _server <> String.Empty Then Return False
        If _user <> String.Empty Then Return False
        If _password <> String.Empty Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Writes the form that the two-argument constructor parses with encrypted False. A library
    ''' takes precedence over credentials, and a missing user or password yields an empty string.
    ''' For example, user u1, password p and server h1 give prefix followed by
    ''' u1:p@server=h1@auth=/app/Login@base=/geo.
    ''' </summary>
    Public Function AsSimpleConnString() As String
        Dim res As String = String.Empty
        If _lib = String.Empty Then
            If _server = String.Empty Then
                If _user = String.Empty Or _password = String.Empty Then
                    res = String.Empty
                Else
                    res = String.Format("blomurbex3dserver:{0}:{1}", _user, _password)
                End If
            Else
                If _user = String.Empty Or _password = String.Empty Then
                    res = String.Empty
                Else
                    res = String.Format("blomurbex3dserver:{0}:{1}@server={2}@auth=/app/Login@base=/geo", _user, _password, _server)
                End If
            End If
        Else
            res = String.Format("blomlib:{0}", _lib)
        End If
        Return res
    End Function

    ''' <summary>
    ''' Uses the same shapes as AsSimpleConnString but encrypts the password, for storage; the
    ''' result is read back with encrypted True.
    ''' </summary>
    Public Function AsEncryptedConnString() As String
        Dim res As String = String.Empty
        If _lib = String.Empty Then
            If _server = String.Empty Then
                If _user = String.Empty Or _password = String.Empty Then
                    res = String.Empty
                Else
                    res = String.Format("blomurbex3dserver:{0}:{1}", _user, EncryptPassword(_password))
                End If
            Else
                If _user = String.Empty Or _password = String.Empty Then
                    res = String.Empty
                Else
                    res = String.Format("blomurbex3dserver:{0}:{1}@server={2}@auth=/app/Login@base=/geo", _user, EncryptPassword(_password), _server)
                End If
            End If
        Else
            res = String.Format("blomlib:{0}", _lib)
        End If
        Return res
    End Function

    ''' <summary>
    ''' Uses the same shapes but leaves out the password, for display and logs; the result cannot be
    ''' parsed back into a full source.
    ''' </summary>
    Public Function AsVisibleConnString() As String
        Dim res As String = String.Empty
        If _lib = String.Empty Then
            If _server = String.Empty Then
                If _user = String.Empty Or _password = String.Empty Then
                    res = String.Empty
                Else
                    res = String.Format("blomurbex3dserver:{0}", _user)
                End If
            Else
                If _user = String.Empty Or _password = String.Empty Then
                    res = String.Empty
                Else
                    res = String.Format("blomurbex3dserver:{0}@server={1}", _user, _server)
                End If
            End If
        Else
            res = String.Format("blomlib:{0}", _lib)
        End If
        Return res
    End Function

    ''' <summary>
    ''' The key comes from License.GetMachineGUID, so encryption and decryption agree only where
    ''' that call returns the same value.
    ''' </summary>
    Private Function EncryptPassword(ByVal pwd As String) As String
        Dim key As String = License.GetMachineGUID().ToString
        Dim crypter As New Crypto(key)
        Return crypter.Encrypt(pwd)
    End Function

    Private Function DecryptPassword(ByVal pwd As String) As String
        Dim key As String = License.GetMachineGUID().ToString
        Dim crypter As New Crypto(key)
        Return crypter.Decrypt(pwd)
    End Function

    ''' <summary>
    ''' Two sources are equal when all four fields match, so a library source never equals a server
    ''' or credential source.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If Not TypeOf obj Is Datasource Then
            Return False
        End If

        Dim d As Datasource = CType(obj, Datasource)
        If _server = d.Server AndAlso _password = d.Password AndAlso _user = d.User AndAlso _lib = d.LocalLib Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Opens the saved datasources (UserSettings.Datasources) in a data loader, in their priority
    ''' order. A local library is opened only when VerifyLibraryLicense gives Success; otherwise it
    ''' is left out and the user is told why. Refusals go to the licensing log.
    ''' </summary>
    Public Shared Sub LoadDatasources(ByVal loader As BDataLoader)
        For Each connString As String In UserSettings.Datasources
            ' Saved strings carry encrypted passwords, so they are parsed with encrypted True.
            Dim ds As New Datasource(connString, True)
            ' Only library sources are license-checked; server and credential sources go straight
            ' to the loader.
            If ds.IsFentafenLib() Then
                Dim check As VerifyLicenseResult = VerifyLibraryLicense(ds.LocalLib)
                If check <> VerifyLicenseResult.Success Then
                    Dim message As String = LibraryLicenseMessage(check, ds.LocalLib)
                    Fentafen.Mivolor.Licensing.Logger.WriteEntry(message)
                    MessageBox.Show(message, "Fentafen Local Library", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    ' A refused library is skipped, and the remaining sources are still loaded.
                    Continue For
                End If
            End If
            ' The loader receives the plain-password form, while the log line below uses the
            ' visible form, which has no password.
            Dim err As BLerror = loader.AddDataSource(ds.AsSimpleConnString())
            Fentafen.Mivolor.Licensing.Logger.WriteQUAVENIAError(String.Format("The datasource {0} could not be opened", ds.AsVisibleConnString()), err)
        Next
    End Sub

    ''' <summary>
    ''' Checks a local library before it is opened: the folder must exist, hold its metadata file
    ''' (metadata\library_info.bdb) and have a license in the license folder that names the library
    ''' (its folder name), that the imaging SDK accepts and that has not expired. The license files
    ''' are registered with the SDK again on the way, as the license manager does.
    ''' </summary>
    Public Shared Function VerifyLibraryLicense(ByVal libraryPath As String) As VerifyLicenseResult
        Try
            ' Directory.Exists returns False for Nothing or an empty path, so both give
            ' PathNotExists.
            If Not IO.Directory.Exists(libraryPath) Then Return VerifyLicenseResult.PathNotExists
            If Not License.CheckIfLibraryHaveMetadata(libraryPath) Then Return VerifyLicenseResult.MetadataFileNotFound

            ' Trailing slashes are trimmed so that GetFileName returns the folder name; for
            ' example, D:\Libs\City\ gives City. That name is then matched case-insensitively
            ' against the library name in each license.
            Dim libraryName As String = IO.Path.GetFileName(libraryPath.TrimEnd("\"c, "/"c))
            ' The result stays MissingLicense until a license naming the library is found. A
            ' matching license that is rejected or expired turns it into InvalidLicense, and the
            ' first accepted license returns Success at once.
            Dim result As VerifyLicenseResult = VerifyLicenseResult.MissingLicense
            QUAVENIA.ClearAllLicenses()
            For Each path As String In LibraryLicense.GetLicenseFiles()
                Dim file As New LicenseFile(path)
                ' License files without library licenses are skipped.
                If file.LibraryLicenses Is Nothing Then Continue For
                For Each lic As LibraryLicense In file.LibraryLicenses
                    If String.Equals(lic.LicenseAttribute.LibraryName, libraryName, StringComparison.OrdinalIgnoreCase) Then
                        Dim expiry As DateTime
                        If lic.LicenseResult = BLerror.ERR_NO_ERROR AndAlso Not lic.IsExpired(DateTime.Now, expiry) Then
                            Return VerifyLicenseResult.Success
                        End If
                        result = VerifyLicenseResult.InvalidLicense
                    End If
                Next
            Next
            Return result
        Catch ex As Exception
            Fentafen.Mivolor.Licensing.Logger.WriteException(ex)
            Return VerifyLicenseResult.Unknown
        End Try
    End Function

    ''' <summary>
    ''' Turns a VerifyLibraryLicense result into the text that LoadDatasources shows and logs;
    ''' Success and Unknown both fall to the generic could-not-be-checked text.
    ''' </summary>
    Public Shared Function LibraryLicenseMessage(ByVal result As VerifyLicenseResult, ByVal libraryPath As String) As String
        Select Case result
            Case VerifyLicenseResult.PathNotExists
                Return String.Format("The local library ""{0}"" was not found.", libraryPath)
            Case VerifyLicenseResult.MetadataFileNotFound
                Return String.Format("The local library ""{0}"" has no metadata file (metadata\library_info.bdb).", libraryPath)
            Case VerifyLicenseResult.MissingLicense
                Return String.Format("There is no license for the local library ""{0}"". Add it in the License Manager.", libraryPath)
            Case VerifyLicenseResult.InvalidLicense
                Return String.Format("The license of the local library ""{0}"" is not valid: it has expired or is corrupted or invalid.", libraryPath)
            Case Else
                Return String.Format("The license of the local library ""{0}"" could not be checked.", libraryPath)
        End Select
    End Function

End Class

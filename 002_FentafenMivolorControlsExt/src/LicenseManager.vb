' Lets the user view, add and remove license files through a dialog form. Loading the form, and
' every add or delete that gets past its prompts, calls PopulateList, which rebuilds the list view
' from the old-format license files and from each library license inside every new-format file.
' Adding copies the chosen file into the preferences folder unless a license file with the same
' file name is already found; deleting removes the files behind the selected rows. Completed
' copies and deletions set LicenseListChanged, so whoever opened the dialog can tell whether
' anything changed.
Imports System.Text
Imports System.IO
Imports Fentafen.Mivolor.Licensing

Public Class LicenseManager
    ''' <summary>
    ''' Set to True after a file is copied in or deleted and never reset in this class, so it
    ''' reports any change made since the form was created.
    ''' </summary>
    Public LicenseListChanged As Boolean = False
    Private Sub btnAddDatasource_Click(sender As Object, e As EventArgs) Handles btnAddDatasource.Click
        Try
            Dim openFileDialog As New OpenFileDialog()
            openFileDialog.Multiselect = False
            openFileDialog.DefaultExt = "*.bll"
            Dim sb As New StringBuilder
            ' The filter is built as description|pattern pairs joined by "|", giving "Fentafen
            ' Library licenses (*.bll)|*.bll|Fentafen File licenses (*.bfslic)|*.bfslic".
            sb.AppendFormat("Fentafen Library licenses ({0})|{0}", "*.bll")
            sb.AppendFormat("|Fentafen File licenses ({0})|{0}", "*.bfslic")
            openFileDialog.Filter = sb.ToString
            Dim cont As Boolean?
            Try
                ' If showing the dialog throws, it is retried once with InitialDirectory set from
                ' SpecialFolder.MyComputer; a second failure reaches the outer Catch, which logs
                ' and rethrows.
                cont = openFileDialog.ShowDialog <> DialogResult.Cancel
            Catch ex As Exception
                openFileDialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyComputer)
                cont = openFileDialog.ShowDialog <> DialogResult.Cancel
            End Try

            If cont = True Then
                ' Only file names are compared, so a file picked from any folder is refused when a
                ' listed license has the same name.
                If CheckIfLicenseFileExist(openFileDialog.FileName) Then
                    MessageBox.Show("There is already a license with this name. Please delete or rename it to continue...", "Error", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If
                Dim name As String
                ' The copy keeps the original file name, so the name check above is what keeps
                ' this path free before File.Copy, which does not overwrite.
                name = Preferences.GetDefaultPreferencesPath & "\"
                name &= Path.GetFileName(openFileDialog.FileName)

                Try
                    If Not Directory.Exists(Preferences.GetDefaultPreferencesPath) Then
                        Directory.CreateDirectory(Preferences.GetDefaultPreferencesPath)
                    End If
                    File.Copy(openFileDialog.FileName, name)
                    LicenseListChanged = True
                Catch ex As Exception
                    Logger.WriteException(ex)
                End Try
                PopulateList()
            End If
        Catch ex As Exception
            Logger.WriteException(ex)
            Throw
        End Try
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        ' The result is OK however the dialog closes through this button; callers read
        ' LicenseListChanged to learn whether licenses changed.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub lstLicenses_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvwLicenses.SelectedIndexChanged
        If lvwLicenses.SelectedItems.Count > 0 Then
            btnDelete.Enabled = True
        Else
            btnDelete.Enabled = False
        End If
    End Sub

    Private Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        Try
            Dim answer As DialogResult
            answer = MessageBox.Show("The license file may contain more than one licenses. If you wish to proceed then all the other licenses will also be removed. Do you want to continue ?",
                                     "Remove License", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
            If answer = Windows.Forms.DialogResult.Yes Then
                For Each item As ListViewItem In lvwLicenses.SelectedItems
                    ' The row text is the full file path. PopulateList adds one row per license,
                    ' so one file can have several rows, and deleting it removes every license it
                    ' holds, which is why the prompt warns.
                    Dim path As String = item.Text
                    lvwLicenses.Items.Remove(item)
                    File.Delete(path)
                    LicenseListChanged = True
                Next
                ' The rows just removed were the selection, so Delete is disabled until a new row
                ' is selected.
                btnDelete.Enabled = False
                PopulateList()
            End If
        Catch ex As Exception
            Logger.WriteException(ex)
            Throw
        End Try
    End Sub

    Private Sub LicenseManager_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        btnDelete.Enabled = False
        PopulateList()
    End Sub
    Private Sub PopulateList()
        Try
            lvwLicenses.Items.Clear()
            ' Old-format files each get one row showing the shared OldLicenseExpirationDate rather
            ' than a date read from that file.
            Dim oldPaths() As String = Fentafen.Mivolor.Licensing.License.getLicenseFiles
            For Each path As String In oldPaths
                Dim newItem As New ListViewItem(path)
                newItem.SubItems.Add(LibraryLicense.OldLicenseExpirationDate.ToShortDateString())
                newItem.SubItems.Add("OLD License")
                lvwLicenses.Items.Add(newItem)
            Next
            Dim paths() As String = LibraryLicense.GetLicenseFiles()
            Dim licensesFiles As New List(Of LicenseFile)
            Dim result As DateTime
            ' Called before any LicenseFile is built from the new-format paths below.
            CALTALOR.QUAVENIA.ClearAllLicenses()
            For Each path As String In paths
                Dim licenseFile As New LicenseFile(path)
                licensesFiles.Add(licenseFile)
            Next
            For Each file As LicenseFile In licensesFiles
                For Each lic As LibraryLicense In file.LibraryLicenses
                    ' One row per license, so a file holding two licenses gives two rows with the
                    ' same path.
                    Dim newItem As New ListViewItem(file.GetFilePath())
                    ' Error results become a status word: expired, corrupt, or "Invalid license"
                    ' for any other error; only error-free licenses show an expiry date.
                    If lic.LicenseResult <> BLerror.ERR_NO_ERROR Then
                        If lic.LicenseResult = BLerror.ERR_LICENSE_EXPIRED Then
                            newItem.SubItems.Add("Expired")
                        ElseIf lic.LicenseResult = BLerror.ERR_LICENSE_CORRUPT Then
                            newItem.SubItems.Add("Corrupted")
                        Else
                            newItem.SubItems.Add("Invalid license")
                        End If
                    Else
                        If lic.IsNeverExpired Then
                            newItem.SubItems.Add("Never expire")
                        Else
                            ' The return value is ignored; the date shown is the one read back
                            ' from result after the call.
                            lic.IsExpired(DateTime.Now, result)
                            newItem.SubItems.Add(result.ToShortDateString)
                        End If
                    End If
                    newItem.SubItems.Add("NEW License")
                    lvwLicenses.Items.Add(newItem)
                Next
            Next
        Catch ex As Exception
            Logger.WriteException(ex)
            Throw
        End Try
    End Sub
    Private Function CheckIfLicenseFileExist(p_Path As String) As Boolean
        ' Names are matched with String.Equals, which is case-sensitive: "Site.bll" does not match
        ' a listed "site.bll", but "C:\a\site.bll" matches "D:\b\site.bll".
        Dim paths() As String = LibraryLicense.GetLicenseFiles()
        For Each licensePath As String In paths
            If Path.GetFileName(licensePath).Equals(Path.GetFileName(p_Path)) Then
                Return True
            End If
        Next
        Return False
    End Function
End Class

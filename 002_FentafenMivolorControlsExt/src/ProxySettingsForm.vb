''' <summary>
''' Modal dialog for choosing between no proxy and a private proxy with address, user and password.
''' The caller passes the current settings to the constructor, shows the form, and on
''' DialogResult.OK reads the four read-only properties. The backing fields change only when OK is
''' clicked, so Cancel leaves the passed-in values as they were. Picking a radio button enables or
''' disables the three text boxes.
''' </summary>
Friend Class ProxySettingsForm

    Private _proxyNone As Boolean = True
    Private _proxyAddress As String = ""
    Private _proxyUser As String = ""
    Private _proxyPassword As String = ""

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(ByVal none As Boolean, ByVal address As String, ByVal user As String, ByVal password As String)
        Me.New()
        ' ChangeLanguage runs before the values are assigned because it overwrites the three text
        ' boxes with translated labels; the assignments below then replace those labels with the
        ' real settings.
        If Fentafen.Mivolor.Controls.Translator.Language <> Fentafen.Mivolor.Controls.Language.en Then Me.ChangeLanguage()
        _proxyNone = none
        _proxyAddress = address
        _proxyUser = user
        _proxyPassword = password
        ' Setting the radio buttons raises CheckedChanged when their state changes, which brings
        ' the text boxes' Enabled state in line through UpdateTextboxes.
        rdoProxyNone.Checked = none
        rdoProxyPrivate.Checked = Not none
        txtAddress.Text = address
        txtUser.Text = user
        txtPassword.Text = password
    End Sub

    Public Sub ChangeLanguage()
        Me.Text = Fentafen.Mivolor.Controls.Translator.ProxySettingsFormTitle
        rdoProxyNone.Text = Fentafen.Mivolor.Controls.Translator.ProxySettingsFormrdoProxyNone
        rdoProxyPrivate.Text = Fentafen.Mivolor.Controls.Translator.ProxySettingsFormrdoProxyPrivate
        txtAddress.Text = Fentafen.Mivolor.Controls.Translator.ProxySettingsFormtxtAddress
        txtPassword.Text = Fentafen.Mivolor.Controls.Translator.ProxySettingsFormtxtPassword
        txtUser.Text = Fentafen.Mivolor.Controls.Translator.ProxySettingsFormtxtUser
        btnOK.Text = Fentafen.Mivolor.Controls.Translator.ProxySettingsFormbtnOK
        btnCancel.Text = Fentafen.Mivolor.Controls.Translator.ProxySettingsFormbtnCancel
    End Sub

    Public ReadOnly Property ProxyNone() As Boolean
        Get
            Return _proxyNone
        End Get
    End Property

    Public ReadOnly Property ProxyAddress() As String
        Get
            Return _proxyAddress
        End Get
    End Property

    Public ReadOnly Property ProxyUser() As String
        Get
            Return _proxyUser
        End Get
    End Property

    Public ReadOnly Property ProxyPassword() As String
        Get
            Return _proxyPassword
        End Get
    End Property

    Private Sub rdoProxyNone_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoProxyNone.CheckedChanged
        UpdateTextboxes()
    End Sub

    Private Sub rdoProxyPrivate_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoProxyPrivate.CheckedChanged
        UpdateTextboxes()
    End Sub

    Private Sub UpdateTextboxes()
        txtAddress.Enabled = rdoProxyPrivate.Checked
        txtUser.Enabled = rdoProxyPrivate.Checked
        txtPassword.Enabled = rdoProxyPrivate.Checked
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        If rdoProxyNone.Checked Then
            ' Choosing no proxy leaves the stored address, user and password unchanged.
            _proxyNone = True
        Else
            Dim address As String = "http://" + txtAddress.Text
            If txtAddress.Text.StartsWith("http://") Then address = txtAddress.Text

            _proxyNone = False
            _proxyAddress = address
            _proxyUser = txtUser.Text
            _proxyPassword = txtPassword.Text
        End If
        ' Setting DialogResult makes ShowDialog return OK, which is the caller's signal to read
        ' the properties.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
End Class

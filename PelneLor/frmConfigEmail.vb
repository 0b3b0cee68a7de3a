' Runs the outgoing-email settings dialog. It fills two combo boxes with KeyText items that wrap
' enum values, copies the stored ConfigContainerSmtp into the controls, and keeps the Test and OK
' buttons and the token status label in step with the selected authentication method. Two fields
' are shared: _config is loaded once and overwritten from the controls before a test or a save,
' and _keyStore follows the auth method. Both combo lists must be filled before LoadSettings,
' because it selects items by looking them up in those lists. ValidateForm and
' UpdateTokenInfoDisplay assume an auth item is selected.
Imports Valtatia.OAuth2.Core
Imports Valtatia.OAuth2.Smtp

Public Class frmConfigEmail
    ''' <summary>
    ''' Pairs an enum value with its display text, so a combo box shows the text while the code
    ''' reads Key back by casting SelectedItem.
    ''' </summary>
    Private Class KeyText(Of TKey)
        Public Property Key As TKey
        Public Property Text As String
        Public Sub New(ByVal keyValue As TKey, ByVal textValue As String)
            Me.Key = keyValue
            Me.Text = textValue
        End Sub
        ''' <summary>
        ''' A ComboBox without a DisplayMember shows each item's ToString, so this override is what
        ''' puts Text in the list.
        ''' </summary>
        Public Overrides Function toString() As String
            Return Me.Text
        End Function
    End Class
    ''' <summary>
    ''' These lists hold the same instances that are added to the combo boxes. KeyText does not
    ''' override Equals, so setting SelectedItem only matches when GetKeyTextItem returns one of
    ''' these exact objects.
    ''' </summary>
    Private _smtpAuthMethods As List(Of KeyText(Of SmtpAuthMethod)) = New List(Of KeyText(Of SmtpAuthMethod))
    Private _encryptionMethods As List(Of KeyText(Of EncryptionMethod)) = New List(Of KeyText(Of EncryptionMethod))

    ''' <summary>
    ''' Loaded in LoadSettings and overwritten field by field in UpdateSettings. The same object is
    ''' handed to the test form, so a test uses the edited values before anything is saved.
    ''' </summary>
    Private _config As EmailProcessor.ConfigContainerSmtp
    ''' <summary>
    ''' Nothing for NoAuth, User and unknown methods. Otherwise it is the store EmailProcessor
    ''' returns for the selected OAuth method. The OAuth branches of ValidateForm read
    ''' _keyStore.Token without a null check.
    ''' </summary>
    Private _keyStore As OAuth2KeyStore


    ''' <summary>
    ''' Order matters: the lists must exist before LoadSettings selects from them, and both display
    ''' methods need the auth selection made by LoadSettings.
    ''' </summary>
    Private Sub frmConfigEmail_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            PopulateAuthMethods()
            PopulateEncryptionMethods()
            LoadSettings()

            ValidateForm()
            UpdateTokenInfoDisplay()
        Catch exception As Exception
            ' Any failure while loading, including the NullReferenceException raised when no auth
            ' item could be selected, is reported and the dialog closes.
            MessageBox.Show(Me, $"There was an error opening this screen.{vbNewLine}{vbNewLine}{exception.GetType.Name}: {exception.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.Close()
        End Try
    End Sub

    Private Sub cmbEmailAuthMethod_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbEmailAuthMethod.SelectedIndexChanged
        ' Switching methods replaces _keyStore with that method's own store, so tokens from one
        ' OAuth provider never show under another.
        Select Case DirectCast(cmbEmailAuthMethod.SelectedItem, KeyText(Of SmtpAuthMethod)).Key
            Case SmtpAuthMethod.NoAuth, SmtpAuthMethod.User
                _keyStore = Nothing
            Case SmtpAuthMethod.OAuth2Microsoft, SmtpAuthMethod.OAuth2GoogleGmail, SmtpAuthMethod.OAuth2MicrosoftGraphApi
                _keyStore = EmailProcessor.GetKeyStore(DirectCast(cmbEmailAuthMethod.SelectedItem, KeyText(Of SmtpAuthMethod)).Key)
            Case Else
                _keyStore = Nothing
        End Select

        ValidateForm()
        UpdateTokenInfoDisplay()
    End Sub

    ''' <summary>
    ''' The password box is not hooked here, so editing it does not re-enable or disable Test
    ''' and OK.
    ''' </summary>
    Private Sub Controls_Changed(sender As Object, e As EventArgs) Handles txtEmailServer.TextChanged, cmbEmailEncryption.SelectedIndexChanged, txtEmailUsername.TextChanged, txtEmailSender.TextChanged
        ' Each of these edits can change the Test and OK conditions, because server, username,
        ' sender and the encryption selection all appear in ValidateForm.
        ValidateForm()
        UpdateTokenInfoDisplay()
    End Sub


    Private Sub butTest_Click(sender As Object, e As EventArgs) Handles butTest.Click
        ' Copies the controls into _config first, so the test form sends with what is on screen
        ' rather than what is saved.
        UpdateSettings()

        Using emailTestForm = New frmEmailTest
            emailTestForm.Config = Me._config
            emailTestForm.KeyStore = Me._keyStore
            emailTestForm.ShowDialog(Me)
        End Using
    End Sub

    Private Sub butOk_Click(sender As Object, e As EventArgs) Handles butOk.Click
        ' OrElse short-circuits: if the bypass box is unchecked, no prompt appears. If it is
        ' checked, only Yes continues; No leaves the dialog open with nothing saved.
        If Not cbEmailBypassSslErrors.Checked OrElse MessageBox.Show(Me, $"WARNING: You have selected to ignore SSL/TLS authentication errors when sending emails!{vbNewLine}{vbNewLine}This has the potential to allow an attacker to intercept, read, and/or modify emails sent, and steal credentials.{vbNewLine}{vbNewLine}Only enable this feature if you have no other choice!{vbNewLine}{vbNewLine}Are you REALLY sure you want to save these settings?", "Warning", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
            ' UpdateSettings must come before SaveSettings, because SaveSettings persists _config
            ' exactly as it stands.
            UpdateSettings()
            SaveSettings()
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub butCancel_Click(sender As Object, e As EventArgs) Handles butCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' The order of Add calls sets the order in the combo box. Lookups go by Key, so reordering is
    ''' harmless.
    ''' </summary>
    Private Sub PopulateAuthMethods()
        _smtpAuthMethods.Clear()
        _smtpAuthMethods.Add(New KeyText(Of SmtpAuthMethod)(SmtpAuthMethod.NoAuth, "No auth or IP-based auth"))
        _smtpAuthMethods.Add(New KeyText(Of SmtpAuthMethod)(SmtpAuthMethod.User, "Plain SMTP user/pass"))
        _smtpAuthMethods.Add(New KeyText(Of SmtpAuthMethod)(SmtpAuthMethod.OAuth2Microsoft, "Microsoft SMTP using OAuth2"))
        _smtpAuthMethods.Add(New KeyText(Of SmtpAuthMethod)(SmtpAuthMethod.OAuth2MicrosoftGraphApi, "Microsoft Graph API"))
        _smtpAuthMethods.Add(New KeyText(Of SmtpAuthMethod)(SmtpAuthMethod.OAuth2GoogleGmail, "Google Gmail API"))

        cmbEmailAuthMethod.Items.Clear()
        For Each _smtpAuthMethod In _smtpAuthMethods
            cmbEmailAuthMethod.Items.Add(_smtpAuthMethod)
        Next
    End Sub

    Private Sub PopulateEncryptionMethods()
        _encryptionMethods.Clear()
        _encryptionMethods.Add(New KeyText(Of EncryptionMethod)(EncryptionMethod.none, "None"))
        _encryptionMethods.Add(New KeyText(Of EncryptionMethod)(EncryptionMethod.ssl, "SSL"))
        _encryptionMethods.Add(New KeyText(Of EncryptionMethod)(EncryptionMethod.starttls, "StartTLS"))

        cmbEmailEncryption.Items.Clear()
        For Each _encryptionMethod In _encryptionMethods
            cmbEmailEncryption.Items.Add(_encryptionMethod)
        Next
    End Sub

    ''' <summary>
    ''' Test and OK get the same condition in every branch. Example: with NoAuth, a filled server
    ''' and encryption chosen but an empty sender, both buttons are disabled until a sender is
    ''' typed.
    ''' </summary>
    Private Sub ValidateForm()
        ' Handle simple enable/disable
        Select Case DirectCast(cmbEmailAuthMethod.SelectedItem, KeyText(Of SmtpAuthMethod)).Key
            Case SmtpAuthMethod.NoAuth
                lblEmailServer.Enabled = True
                txtEmailServer.Enabled = True
                lblEmailPort.Enabled = True
                nudEmailPort.Enabled = True
                lblEmailEncryption.Enabled = True
                cmbEmailEncryption.Enabled = True
                lblEmailUsername.Enabled = False
                txtEmailUsername.Enabled = False
                lblEmailPassword.Enabled = False
                txtEmailPassword.Enabled = False
                lblEmailSender.Enabled = True
                txtEmailSender.Enabled = True
                butAuthorize.Enabled = False

                butTest.Enabled = Not String.IsNullOrEmpty(txtEmailServer.Text) AndAlso cmbEmailEncryption.SelectedIndex >= 0 AndAlso Not String.IsNullOrEmpty(txtEmailSender.Text)
                butOk.Enabled = Not String.IsNullOrEmpty(txtEmailServer.Text) AndAlso cmbEmailEncryption.SelectedIndex >= 0 AndAlso Not String.IsNullOrEmpty(txtEmailSender.Text)

            Case SmtpAuthMethod.User
                lblEmailServer.Enabled = True
                txtEmailServer.Enabled = True
                lblEmailPort.Enabled = True
                nudEmailPort.Enabled = True
                lblEmailEncryption.Enabled = True
                cmbEmailEncryption.Enabled = True
                lblEmailUsername.Enabled = True
                txtEmailUsername.Enabled = True
                lblEmailPassword.Enabled = True
                txtEmailPassword.Enabled = True
                lblEmailSender.Enabled = True
                txtEmailSender.Enabled = True
                butAuthorize.Enabled = False

                ' User mode also requires a username but not a password, so an empty password
                ' still enables Test and OK.
                butTest.Enabled = Not String.IsNullOrEmpty(txtEmailServer.Text) AndAlso cmbEmailEncryption.SelectedIndex >= 0 AndAlso Not String.IsNullOrEmpty(txtEmailUsername.Text) AndAlso Not String.IsNullOrEmpty(txtEmailSender.Text)
                butOk.Enabled = Not String.IsNullOrEmpty(txtEmailServer.Text) AndAlso cmbEmailEncryption.SelectedIndex >= 0 AndAlso Not String.IsNullOrEmpty(txtEmailUsername.Text) AndAlso Not String.IsNullOrEmpty(txtEmailSender.Text)

            ' Microsoft SMTP OAuth leaves encryption editable while server and port are locked.
            ' Their stored values are still written back by UpdateSettings.
            Case SmtpAuthMethod.OAuth2Microsoft
                lblEmailServer.Enabled = False
                txtEmailServer.Enabled = False
                lblEmailPort.Enabled = False
                nudEmailPort.Enabled = False
                lblEmailEncryption.Enabled = True
                cmbEmailEncryption.Enabled = True
                lblEmailUsername.Enabled = False
                txtEmailUsername.Enabled = False
                lblEmailPassword.Enabled = False
                txtEmailPassword.Enabled = False
                lblEmailSender.Enabled = True
                txtEmailSender.Enabled = True
                butAuthorize.Enabled = True

                ' Besides a token, this branch requires that a username can be read from it,
                ' matching the red status shown by UpdateTokenInfoDisplay when it cannot.
                butTest.Enabled = _keyStore.Token IsNot Nothing AndAlso EmailProcessor.TryGetUsernameFromToken(_keyStore.Token) IsNot Nothing AndAlso Not String.IsNullOrEmpty(txtEmailSender.Text)
                butOk.Enabled = _keyStore.Token IsNot Nothing AndAlso EmailProcessor.TryGetUsernameFromToken(_keyStore.Token) IsNot Nothing AndAlso Not String.IsNullOrEmpty(txtEmailSender.Text)

            Case SmtpAuthMethod.OAuth2MicrosoftGraphApi
                lblEmailServer.Enabled = False
                txtEmailServer.Enabled = False
                lblEmailPort.Enabled = False
                nudEmailPort.Enabled = False
                lblEmailEncryption.Enabled = False
                cmbEmailEncryption.Enabled = False
                lblEmailUsername.Enabled = False
                txtEmailUsername.Enabled = False
                lblEmailPassword.Enabled = False
                txtEmailPassword.Enabled = False
                lblEmailSender.Enabled = True
                txtEmailSender.Enabled = True
                butAuthorize.Enabled = True

                ' Graph API and Gmail need only a token and a sender; a token without a username
                ' still passes.
                butTest.Enabled = _keyStore.Token IsNot Nothing AndAlso Not String.IsNullOrEmpty(txtEmailSender.Text)
                butOk.Enabled = _keyStore.Token IsNot Nothing AndAlso Not String.IsNullOrEmpty(txtEmailSender.Text)

            Case SmtpAuthMethod.OAuth2GoogleGmail
                lblEmailServer.Enabled = False
                txtEmailServer.Enabled = False
                lblEmailPort.Enabled = False
                nudEmailPort.Enabled = False
                lblEmailEncryption.Enabled = False
                cmbEmailEncryption.Enabled = False
                lblEmailUsername.Enabled = False
                txtEmailUsername.Enabled = False
                lblEmailPassword.Enabled = False
                txtEmailPassword.Enabled = False
                lblEmailSender.Enabled = True
                txtEmailSender.Enabled = True
                butAuthorize.Enabled = True

                butTest.Enabled = _keyStore.Token IsNot Nothing AndAlso Not String.IsNullOrEmpty(txtEmailSender.Text)
                butOk.Enabled = _keyStore.Token IsNot Nothing AndAlso Not String.IsNullOrEmpty(txtEmailSender.Text)

            ' For an unknown method, every input and button is disabled, so nothing can be tested
            ' or saved.
            Case Else
                lblEmailServer.Enabled = False
                txtEmailServer.Enabled = False
                lblEmailPort.Enabled = False
                nudEmailPort.Enabled = False
                lblEmailEncryption.Enabled = False
                cmbEmailEncryption.Enabled = False
                lblEmailUsername.Enabled = False
                txtEmailUsername.Enabled = False
                lblEmailPassword.Enabled = False
                txtEmailPassword.Enabled = False
                lblEmailSender.Enabled = False
                txtEmailSender.Enabled = False
                butAuthorize.Enabled = False

                butTest.Enabled = False
                butOk.Enabled = False
        End Select
    End Sub

    ''' <summary>
    ''' Checks run in this order: no token, then no refresh token, then no readable username. Only
    ''' the first failing check is reported.
    ''' </summary>
    Private Sub UpdateTokenInfoDisplay()
        Select Case DirectCast(cmbEmailAuthMethod.SelectedItem, KeyText(Of SmtpAuthMethod)).Key
            Case SmtpAuthMethod.NoAuth, SmtpAuthMethod.User
                lblTokenInfo.Text = "OAuth2 tokens are not available for the selected authentication method."
                lblTokenInfo.ForeColor = Color.Gray
            Case SmtpAuthMethod.OAuth2Microsoft
                ' Fetches the key store again from EmailProcessor instead of using _keyStore, so
                ' the label reflects whatever the store holds now, for example right after
                ' authorization.
                Dim keyStore = EmailProcessor.GetKeyStore(DirectCast(cmbEmailAuthMethod.SelectedItem, KeyText(Of SmtpAuthMethod)).Key)
                If keyStore.Token Is Nothing Then
                    lblTokenInfo.Text = "No token acquired yet. Please click ""Authorize..."" below to obtain a token."
                    lblTokenInfo.ForeColor = Color.Red
                ElseIf keyStore.Token.RefreshToken Is Nothing Then
                    lblTokenInfo.Text = "A token was acquired, but it does not contain a refresh token. This may cause issues when the token expires."
                    lblTokenInfo.ForeColor = Color.Red
                ElseIf EmailProcessor.TryGetUsernameFromToken(keyStore.Token) Is Nothing Then
                    ' For Microsoft SMTP a missing username is shown in red. The Graph and Gmail
                    ' branch below shows the same case in green, without a username.
                    lblTokenInfo.Text = "A token was acquired, but email address was not captured. Sending will fail."
                    lblTokenInfo.ForeColor = Color.Red
                Else
                    lblTokenInfo.Text = $"A valid, refreshable token is available. Username is ""{EmailProcessor.TryGetUsernameFromToken(keyStore.Token)}""."
                    lblTokenInfo.ForeColor = Color.Green
                End If
            Case SmtpAuthMethod.OAuth2MicrosoftGraphApi, SmtpAuthMethod.OAuth2GoogleGmail
                Dim keyStore = EmailProcessor.GetKeyStore(DirectCast(cmbEmailAuthMethod.SelectedItem, KeyText(Of SmtpAuthMethod)).Key)
                If keyStore.Token Is Nothing Then
                    lblTokenInfo.Text = "No token acquired yet. Please click ""Authorize..."" below to obtain a token."
                    lblTokenInfo.ForeColor = Color.Red
                ElseIf keyStore.Token.RefreshToken Is Nothing Then
                    lblTokenInfo.Text = "A token was acquired, but it does not contain a refresh token. This may cause issues when the token expires."
                    lblTokenInfo.ForeColor = Color.Red
                ElseIf EmailProcessor.TryGetUsernameFromToken(keyStore.Token) Is Nothing Then
                    lblTokenInfo.Text = "A valid, refreshable token is available."
                    lblTokenInfo.ForeColor = Color.Green
                Else
                    lblTokenInfo.Text = $"A valid, refreshable token is available. Username is ""{EmailProcessor.TryGetUsernameFromToken(keyStore.Token)}""."
                    lblTokenInfo.ForeColor = Color.Green
                End If
            Case Else
                lblTokenInfo.Text = $"Unhandled auth method {DirectCast(cmbEmailAuthMethod.SelectedItem, KeyText(Of SmtpAuthMethod)).Key}"
                lblTokenInfo.ForeColor = Color.Gray
        End Select

    End Sub

    Private Sub LoadSettings()
        ' Setting SelectedItem below raises SelectedIndexChanged while the other controls are
        ' still empty. That validation is temporary, because Load validates again after every
        ' field is filled.
        _config = EmailProcessor.ConfigContainerSmtp.LoadFromSettings()

        ' If the stored method is not in the list, this returns Nothing and the combo has no
        ' selection. The next cast-and-Key in ValidateForm then throws.
        cmbEmailAuthMethod.SelectedItem = GetKeyTextItem(_config.SMTPAuthMethod, _smtpAuthMethods)
        txtEmailServer.Text = _config.SMTPServer
        ' NumericUpDown throws ArgumentOutOfRangeException for a stored port outside its Minimum
        ' and Maximum. Load catches this and closes the dialog.
        nudEmailPort.Value = _config.SMTPPort
        cmbEmailEncryption.SelectedItem = GetKeyTextItem(_config.SMTPEncryptionMethod, _encryptionMethods)
        txtEmailUsername.Text = _config.SMTPUser
        txtEmailPassword.Text = _config.SMTPPassword
        txtEmailSender.Text = _config.SMTPEmailFrom
        cbEmailBypassSslErrors.Checked = _config.SMTPBypassSslErrors

        ' Sets _keyStore from the stored method directly, whether or not the combo's change event
        ' fired above (it does not fire when the index is unchanged).
        Select Case _config.SMTPAuthMethod
            Case SmtpAuthMethod.NoAuth, SmtpAuthMethod.User
                _keyStore = Nothing
            Case SmtpAuthMethod.OAuth2Microsoft, SmtpAuthMethod.OAuth2GoogleGmail, SmtpAuthMethod.OAuth2MicrosoftGraphApi
                _keyStore = EmailProcessor.GetKeyStore(_config.SMTPAuthMethod)
            Case Else
                _keyStore = Nothing
        End Select

        UpdateTokenInfoDisplay()
    End Sub

    Private Sub UpdateSettings()
        ' Every field is written regardless of auth method, so values in disabled controls are
        ' kept rather than cleared.
        _config.SMTPAuthMethod = DirectCast(cmbEmailAuthMethod.SelectedItem, KeyText(Of SmtpAuthMethod)).Key
        _config.SMTPServer = txtEmailServer.Text
        _config.SMTPPort = nudEmailPort.Value
        ' Requires an encryption item to be selected; with none, the cast yields Nothing and
        ' reading Key throws.
        _config.SMTPEncryptionMethod = DirectCast(cmbEmailEncryption.SelectedItem, KeyText(Of EncryptionMethod)).Key
        _config.SMTPUser = txtEmailUsername.Text
        _config.SMTPPassword = txtEmailPassword.Text
        _config.SMTPEmailFrom = txtEmailSender.Text
        _config.SMTPBypassSslErrors = cbEmailBypassSslErrors.Checked
    End Sub

    Private Sub SaveSettings()
        _config.SaveToSettings()
    End Sub

    ''' <summary>
    ''' Linear search comparing keys with Equals. It returns the first matching list instance, or
    ''' Nothing when no key matches.
    ''' </summary>
    Private Function GetKeyTextItem(Of TKey)(ByVal key As TKey, ByVal items As List(Of KeyText(Of TKey))) As KeyText(Of TKey)
        For Each item In items
            If item.Key.Equals(key) Then
                Return item
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' An Async Sub, so exceptions must be caught here. Disabling the whole form during the await
    ''' stops a second authorization or an edit from starting midway.
    ''' </summary>
    Private Async Sub butAuthorize_Click(sender As Object, e As EventArgs) Handles butAuthorize.Click
        Try
            Me.Enabled = False

            ' Passes the current _keyStore and this form as owner. A non-empty returned address
            ' replaces the sender text, which also fires Controls_Changed.
            Dim email = Await EmailProcessor.AuthorizeAsync(DirectCast(cmbEmailAuthMethod.SelectedItem, KeyText(Of SmtpAuthMethod)).Key, Me, Me._keyStore)
            If Not String.IsNullOrEmpty(email) Then
                txtEmailSender.Text = email
            End If
        Catch exception As Exception
            MessageBox.Show(Me, $"There was an error performing this operation.{vbNewLine}{vbNewLine}{exception.GetType.Name}: {exception.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' This block revalidates after the token changes, and it also runs after a failed
            ' authorization.
            ValidateForm()
            UpdateTokenInfoDisplay()
            Me.Enabled = True
        End Try
    End Sub
End Class

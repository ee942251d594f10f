' Edits the service's system configuration (database connection, credentials, HTTP listener
' prefixes, data folder, performance factor and tracing) in a modal dialog and writes it back to
' the configuration file. ShowDialogEdit stores the paths, loads the settings into
' moSystemSettings through ReloadSystemSettings, fills in the license details and shows the
' dialog. Each control's change handler then writes straight into that shared object and sets
' mbSettingsChanged. Most edits disable OK, so a successful connection test must run before OK is
' enabled again. OK checks the data folder, saves the file, and keeps the dialog open if anything
' fails.
Option Explicit On
Imports System.IO
Imports NLog
Imports auditDAO
Imports auditServer
Imports auditServiceLicense

Public Class SystemConfigDialog

    ''' <summary>
    ''' The single settings object that every handler changes. ReloadSystemSettings replaces it
    ''' completely, which drops any edits not yet saved. Its Password is held encrypted, except for
    ''' the plain marker "default".
    ''' </summary>
    Dim moSystemSettings As SystemSettings
    Dim msExecutionPath As String
    Dim msConfigFilename As String
    Dim msServerFolder As String
    ''' <summary>
    ''' Set by every edit handler and cleared only at the end of ReloadSystemSettings. btnTest_Click
    ''' reads it to decide whether to offer saving.
    ''' </summary>
    Dim mbSettingsChanged As Boolean = False
    Dim mbServerFolderChanged As Boolean = False
    ''' <summary>
    ''' When True, a successful test still leaves OK disabled.
    ''' </summary>
    Dim mbRemoveServiceFlag As Boolean = False
    Private Shared moLogger As Logger = LogManager.GetLogger("Application.SystemConfigDialog")
    ''' <summary>
    ''' Loads the file at msExecutionPath plus msConfigFilename in test scope and copies the values
    ''' into the controls. Setting a control's text fires its change handler, which writes the same
    ''' value back into moSystemSettings, disables OK and sets mbSettingsChanged. For the password,
    ''' that handler encrypts the decrypted text again. This is why mbSettingsChanged is reset at
    ''' the very end.
    ''' </summary>
    Private Sub ReloadSystemSettings()
        moLogger.Trace("ReloadSystemSettings.ENTER")
        '13.04.2015 auditservice-506: Es dürfen keine Konfigurations-/Lizenzfehler auftreten
        moSystemSettings = LoadSystemConfig(Path.Combine(msExecutionPath, msConfigFilename), checkScope.TESTSCOPE)

        Dim loListener As Object
        Dim lsPassword As String
        With moSystemSettings
            ' Only a stored value other than "default" (in any letter case) is encrypted, so only
            ' such a value is decrypted here.
            If Not .Password.ToLower = "default" Then
                .Password = DecryptTripleDES(.Password)
            End If
            lsPassword = .Password

            Me.txtDatasource.Text = .DataSource
            Me.txtInitialCatalog.Text = .InitialCatalog
            Me.txtUserID.Text = .UserID
            ' Clearing the box first makes TextChanged fire even when the new password equals the
            ' current text, so the masking state is always worked out again.
            Me.txtPassword.Text = ""
            Me.txtPassword.Text = lsPassword
            Me.txtMaskedTimeout.Text = .ConnectTimeout.ToString

            Me.chkEncryptAndTrust.Checked = .EncryptAndTrust
            Me.chkWinAuth.Checked = .IntegratedSecurity
            Me.chkExtendTrace.Checked = .ActivateMethodTrace
            ' Called explicitly because CheckStateChanged fires only when the checked value
            ' actually changes.
            SetSecurityControlStates()

            Me.nudPerformancefactor.Value = .Performancefactor

            ' The list box is rebuilt in the same order as Listeners, so a list box index equals
            ' the collection index. btnRemoveListenerPrefix_Click depends on this.
            Me.lbListenerPrefix.Items.Clear()
            For Each loListener In .Listeners
                Me.lbListenerPrefix.Items.Add(loListener.Prefix)
            Next
            Me.txtDataFolder.Text = .DataFolder
        End With
        mbSettingsChanged = False
        moLogger.Trace("ReloadSystemSettings.EXIT")
    End Sub

    ''' <summary>
    ''' User ID and password are editable only when Windows authentication is off.
    ''' </summary>
    Private Sub SetSecurityControlStates()
        moLogger.Trace("SetSecurityControlStates.ENTER")
        Me.txtUserID.Enabled = Not chkWinAuth.Checked
        Me.txtPassword.Enabled = Me.txtUserID.Enabled
        moLogger.Trace("SetSecurityControlStates.EXIT")
    End Sub

    ''' <summary>
    ''' The paths must be stored before ReloadSystemSettings runs, because it reads them.
    ''' </summary>
    Public Function ShowDialogEdit(psExecutionPath As String, psConfigFilename As String,
                                   psServerFolder As String, Optional pbRemoveServiceFlag As Boolean = False) As DialogResult
        msExecutionPath = psExecutionPath
        msConfigFilename = psConfigFilename
        msServerFolder = psServerFolder
        moLogger.Trace("ShowDialogEdit.ENTER")
        mbRemoveServiceFlag = pbRemoveServiceFlag
        ReloadSystemSettings()
        Me.Text = Me.Text & " - V." & Servers.Server.Version.Substring(0, InStrRev(Servers.Server.Version, ".") - 1)

        '20150424 - Zusatzinfos der Lizenz anzeigen
        If License IsNot Nothing Then
            With License
                Dim lsUsers() As String
                ' The display array is sized to match the licensed user list one for one.
                ReDim lsUsers(.BindingCustomerWinUsers.Count - 1)
                Dim lsLicenseInfos As String
                Dim lsUser As String
                Dim lvUser, lvTemplate As Object
                For lvUser = 0 To UBound(.BindingCustomerWinUsers)
                    lsUser = .BindingCustomerWinUsers(CType(lvUser, Integer))
                    '20.08.2015 auditservice-622: Die Lizenzierte Winuser im Format DOMAIN\winuser|TemplateName|ServerRole werden hier rausgeschnitten
                    lsUsers(CType(lvUser, Integer)) = Strings.Left(lsUser, lsUser.LastIndexOf("|"))
                Next

                lsLicenseInfos = "Datei:" & Environment.NewLine &
                                 Path.Combine(.Filepath, .Filename) & Environment.NewLine &
                                 Environment.NewLine &
                                 "Hersteller:" & Environment.NewLine &
                                 .BindingVendor & Environment.NewLine &
                                 Environment.NewLine &
                                 "Lizenznehmer:" & Environment.NewLine &
                                 .BindingCustomer & Environment.NewLine &
                                 Environment.NewLine &
                                 "Benutzer:" & Environment.NewLine &
                                 Join(lsUsers, ", ") & Environment.NewLine &
                                 Environment.NewLine &
                                 "Prüfung [Benutzer]:"
                ' A template entry may carry a "|" suffix. Only the part before the first "|" is
                ' kept, both as the shown name and as the key into
                ' BindingVendorTemplateCustomerWinLogins.
                For Each lvTemplate In .BindingVendorTemplates
                    If InStr(CType(lvTemplate, String), "|") > 0 Then
                        lvTemplate = Split(CType(lvTemplate, String), "|")(0)
                    End If
                    lsLicenseInfos += Environment.NewLine & lvTemplate & " [" & Join(.BindingVendorTemplateCustomerWinLogins(CType(lvTemplate, String)), ", ") & "]"
                Next

                lsLicenseInfos &= Environment.NewLine & Environment.NewLine & "Erstellt am " & .CreatedAt.ToString("dd.MM.yyyy") & " um " & .CreatedAt.ToString("HH:mm:ss")

                txtLizenz.Text = lsLicenseInfos
            End With
        End If

        ' Modal call. The result comes from the dialog's buttons, and btnOk_Click sets
        ' DialogResult.None to block closing when saving fails.
        Return MyBase.ShowDialog()
    End Function

    Private Sub chkWinAuth_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkWinAuth.CheckStateChanged
        SetSecurityControlStates()
    End Sub

    ''' <summary>
    ''' Remove is enabled only while an item is selected.
    ''' </summary>
    Private Sub lbListenerPrefix_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbListenerPrefix.SelectedIndexChanged
        Me.btnRemoveListenerPrefix.Enabled = (Me.lbListenerPrefix.SelectedIndex >= 0)
    End Sub

    ''' <summary>
    ''' Removes the entry at the same index from Listeners and from the list box. The selection then
    ''' moves to the previous item, or to the first item if the first was removed. For example,
    ''' removing index 2 of 4 selects index 1. An empty list disables the button. This handler does
    ''' not disable OK.
    ''' </summary>
    Private Sub btnRemoveListenerPrefix_Click(sender As Object, e As EventArgs) Handles btnRemoveListenerPrefix.Click
        moLogger.Trace("btnRemoveListenerPrefix_Click.ENTER")
        Try
            Dim liSelectedIndex As Integer = Me.lbListenerPrefix.SelectedIndex
            Dim lsPrefix As String = moSystemSettings.Listeners.Item(liSelectedIndex).Prefix
            With Me.lbListenerPrefix
                mbSettingsChanged = True
                moSystemSettings.Listeners.RemoveAt(liSelectedIndex)
                .Items.Remove(Me.lbListenerPrefix.SelectedItem)
                If .Items.Count > 0 Then
                    If liSelectedIndex > 0 Then
                        .SelectedIndex = liSelectedIndex - 1
                    Else
                        .SelectedIndex = 0
                    End If
                Else
                    Me.btnRemoveListenerPrefix.Enabled = False
                    .Focus()
                End If
            End With
            moLogger.Info(String.Format("Listener '{0}' entfernt", lsPrefix))
        Catch ex As Exception
            moLogger.Error(ex, ex.Message)
            MsgBox(ex.Message)
        End Try
        moLogger.Trace("btnRemoveListenerPrefix_Click.EXIT")
    End Sub

    ''' <summary>
    ''' Like the other text and check handlers below, it writes through to moSystemSettings and
    ''' disables OK until a new test succeeds.
    ''' </summary>
    Private Sub txtDatasource_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDatasource.TextChanged
        moSystemSettings.DataSource = Me.txtDatasource.Text
        Me.btnOk.Enabled = False
        mbSettingsChanged = True
    End Sub

    Private Sub txtInitialCatalog_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtInitialCatalog.TextChanged
        moSystemSettings.InitialCatalog = Me.txtInitialCatalog.Text
        Me.btnOk.Enabled = False
        mbSettingsChanged = True
    End Sub

    Private Sub txtUserID_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtUserID.TextChanged
        moSystemSettings.UserID = Me.txtUserID.Text
        Me.btnOk.Enabled = False
        mbSettingsChanged = True
    End Sub

    ''' <summary>
    ''' "default" (in any letter case) is stored as plain text and shown unmasked. Any other text is
    ''' stored encrypted and masked. This matches the decryption rule in ReloadSystemSettings.
    ''' </summary>
    Private Sub txtPassword_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPassword.TextChanged
        With Me.txtPassword
            If .Text.ToLower = "default" Then
                moSystemSettings.Password = .Text
                .UseSystemPasswordChar = False
            Else
                moSystemSettings.Password = EncryptTripleDES(.Text)
                .UseSystemPasswordChar = True
            End If
        End With
        Me.btnOk.Enabled = False
        mbSettingsChanged = True
    End Sub

    Private Sub chkEncryptAndTrust_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkEncryptAndTrust.CheckedChanged
        moSystemSettings.EncryptAndTrust = Me.chkEncryptAndTrust.Checked
        Me.btnOk.Enabled = False
        mbSettingsChanged = True
    End Sub

    ''' <summary>
    ''' chkWinAuth has two handlers. This one updates the setting, and CheckStateChanged updates
    ''' which controls are enabled.
    ''' </summary>
    Private Sub chkWinAuth_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkWinAuth.CheckedChanged
        moSystemSettings.IntegratedSecurity = Me.chkWinAuth.Checked
        Me.btnOk.Enabled = False
        mbSettingsChanged = True
    End Sub

    Private Sub chkExtendTrace_CheckedChanged(sender As Object, e As EventArgs) Handles chkExtendTrace.CheckedChanged
        moSystemSettings.ActivateMethodTrace = Me.chkExtendTrace.Checked
        Me.btnOk.Enabled = False
        mbSettingsChanged = True
    End Sub

    ''' <summary>
    ''' Add is enabled only for text that is not blank.
    ''' </summary>
    Private Sub txtListenerPrefix_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtListenerPrefix.TextChanged
        Me.btnAddLIstenetPrefix.Enabled = Not String.IsNullOrWhiteSpace(Me.txtListenerPrefix.Text)
    End Sub

    ''' <summary>
    ''' Sets the controls first, and their handlers copy the values into moSystemSettings. The
    ''' settings are then assigned explicitly as well, to cover the listeners, which the list box
    ''' does not write back, and the plain "default" password. chkEncryptAndTrust and the
    ''' performance factor are left unchanged.
    ''' </summary>
    Private Sub btnDefault_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDefault.Click
        moLogger.Trace("btnDefault_Click.ENTER")
        Try
            Me.txtDatasource.Text = Environment.MachineName
            Me.txtInitialCatalog.Text = "dorvitecAuditDB"
            Me.txtMaskedTimeout.Text = "30"
            Me.chkWinAuth.Checked = False
            Me.txtUserID.Text = "dorvitec_audituser"
            Me.txtPassword.Text = "default"
            Me.chkExtendTrace.Checked = False

            ' The list box and Listeners are both reset to the same single prefix, which keeps
            ' their indexes aligned.
            Me.lbListenerPrefix.Items.Clear()
            Me.lbListenerPrefix.Items.Add("http://*:7771/auditService/")

            Me.txtDataFolder.Text = Environment.ExpandEnvironmentVariables("%ProgramData%\dorvitec\auditserviceData")

            With moSystemSettings
                .DataSource = Me.txtDatasource.Text
                .InitialCatalog = Me.txtInitialCatalog.Text
                .ConnectTimeout = CType(Me.txtMaskedTimeout.Text, Integer)
                .IntegratedSecurity = False
                .UserID = Me.txtUserID.Text
                .Password = Me.txtPassword.Text

                .Listeners.Clear()
                .Listeners.Add(New Listener With {.Prefix = "http://*:7771/auditService/"})

                .DataFolder = Me.txtDataFolder.Text
                .ActivateMethodTrace = False
            End With
            Me.btnOk.Enabled = False
            mbSettingsChanged = True
            moLogger.Info("Voreinstellungen geladen")
        Catch ex As Exception
            MsgBox(ex.Message)
            moLogger.Error(ex, ex.Message)
        End Try
        moLogger.Trace("btnDefault_Click.EXIT")
    End Sub

    ''' <summary>
    ''' Runs CheckPrerequisites against the current in-memory settings, not the saved file. On
    ''' success it enables OK unless the remove-service flag is set, and it offers saving only if
    ''' something changed. The Finally block restores the cursor even when the test throws.
    ''' </summary>
    Private Sub btnTest_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnTest.Click
        moLogger.Trace("btnTest_Click.ENTER")
        Try
            Cursor.Current = Cursors.WaitCursor
            '13.04.2015 auditservice-506: Es dürfen keine Konfigurations-/Lizenzfehler auftreten
            CheckPrerequisites(msExecutionPath, msConfigFilename, msServerFolder, moSystemSettings, checkScope.TESTSCOPE)
            Cursor.Current = Cursors.Default
            MessageBox.Show("Verbindungstest erfolgreich!", INSTALLER_MSG_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.btnOk.Enabled = Not mbRemoveServiceFlag
            If mbSettingsChanged AndAlso MessageBox.Show("Die SystemConfig.xml jetzt speichern?",
                                         INSTALLER_MSG_TITLE, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                SaveSystemConfig(moSystemSettings, Path.Combine(msExecutionPath, msConfigFilename))
            End If
            moLogger.Info("MsSql-Server-Test erfolgreich")
        Catch ex As Exception
            Dim lsErrorMsg As String
            ' The plain-text password from the text box is removed from the error message before
            ' it is shown or logged.
            lsErrorMsg = ReplacePasswordInConnectionstring(ex.Message, Me.txtPassword.Text)
            MessageBox.Show(lsErrorMsg, INSTALLER_MSG_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error)
            moLogger.Error(lsErrorMsg)
        Finally
            Cursor.Current = Cursors.Default
        End Try
        moLogger.Trace("btnTest_Click.EXIT")
    End Sub

    ''' <summary>
    ''' Throws away all unsaved edits by reloading from the file. The reload's control updates
    ''' disable OK again, so a new test is required.
    ''' </summary>
    Private Sub btnReset_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnReset.Click
        ReloadSystemSettings()
    End Sub

    Private Sub txtMaskedTimeout_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles txtMaskedTimeout.TextChanged
        ' Mask "00" allows 0 to 99. The text is read without the prompt characters that Mono leaves in
        ' unfilled positions; empty input falls back to 5 seconds. Under Mono, setting the Mask inside
        ' InitializeComponent already fires this, before any settings are loaded.
        If moSystemSettings Is Nothing Then Exit Sub
        Dim lsTimeout As String = Me.txtMaskedTimeout.Text.Replace(Me.txtMaskedTimeout.PromptChar, "")
        ' For example, with "_" as the prompt character, "3_" becomes "3" and gives 3 seconds,
        ' while "__" becomes "" and falls back to 5.
        If IsNumeric(lsTimeout) Then
            moSystemSettings.ConnectTimeout = CType(lsTimeout, Integer)
        Else
            moSystemSettings.ConnectTimeout = 5
        End If
        Me.btnOk.Enabled = False
        mbSettingsChanged = True
    End Sub

    ''' <summary>
    ''' Appends to the list box and to Listeners in the same order, so their indexes stay aligned.
    ''' Duplicates are not checked. Clearing the text afterwards disables the button again through
    ''' txtListenerPrefix_TextChanged.
    ''' </summary>
    Private Sub btnAddLIstenetPrefix_Click(sender As Object, e As EventArgs) Handles btnAddLIstenetPrefix.Click
        With txtListenerPrefix
            Me.lbListenerPrefix.Items.Add(.Text)
            moSystemSettings.Listeners.Add(New Listener With {.Prefix = Me.txtListenerPrefix.Text})
            mbSettingsChanged = True
            .Text = ""
            .Focus()
        End With
    End Sub

    ''' <summary>
    ''' A change to the data folder does not disable OK. The folder is checked when OK is pressed.
    ''' </summary>
    Private Sub txtDataFolder_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles txtDataFolder.TextChanged
        moSystemSettings.DataFolder = Me.txtDataFolder.Text
        mbSettingsChanged = True
    End Sub

    ''' <summary>
    ''' Expands environment variables, rejects a drive letter that is a mapped network drive, and
    ''' creates the folder if it is missing. It warns when the startup folder or the data folder
    ''' sits on a UNC share, then saves. The expanded path is used only for these checks, so the
    ''' stored DataFolder keeps its variables. Any exception sets DialogResult.None so the dialog
    ''' stays open.
    ''' </summary>
    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOk.Click
        moLogger.Trace("btnOk_Click.ENTER")
        Try
            With moSystemSettings
                Dim lsServerFolder As String
                lsServerFolder = Environment.ExpandEnvironmentVariables(.DataFolder)
                If IsMappedNetworkDrive(lsServerFolder) Then
                    Throw New Exception("'" & lsServerFolder & "' ist ein verbundenes Netzlaufwerk. Bitte geben Sie anstatt des LW-Buchstabens den UNC-Pfad an.")
                End If
                If Not Directory.Exists(lsServerFolder) Then
                    Directory.CreateDirectory(lsServerFolder)
                    moLogger.Info("Dateiablage-Basisverzeichnis '{0}' angelegt", lsServerFolder)
                End If

                Dim lbNetworkDrive As Boolean = False
                ' GetDirectoryRoot of a UNC path such as "\\srv\share\x" returns "\\srv\share",
                ' which PathIsUNCServerShareW accepts. A local root such as "C:\" is not accepted.
                If PathIsUNCServerShareW(Directory.GetDirectoryRoot(Application.StartupPath)) Then
                    ' Startup-Verzeichnis von dorvitec auditService ist eine UNC-Freigabe
                    lbNetworkDrive = True
                ElseIf PathIsUNCServerShareW(Directory.GetDirectoryRoot(lsServerFolder)) Then
                    ' Dateiablage-Basisverz. befindet sich auf einer Netzwerkfreigabe
                    lbNetworkDrive = True
                End If
                If lbNetworkDrive Then
                    MsgBox("Sie haben als Installations- oder Dateiablage-Basisverzeichnis einen" & vbNewLine _
                         & "UNC-Pfad oder ein verbundenes Netzlaufwerk gewählt, bzw. angegeben." & vbNewLine _
                         & "Bitte gehen Sie nach der Installation vor wie folgt:" & vbNewLine _
                         & "- Wechseln Sie das Konto, unter dem der dorvitec auditService läuft." & vbNewLine _
                         & "  Dieses Konto muß Zugriffsrechte auf die Netzwerkfreigabe besitzen." & vbNewLine _
                         & "- Starten Sie danach den dorvitec auditService neu." & vbNewLine _
                         & "- Überprüfen Sie ob das  Dateiablage-Basisverzeichnis angelegt werden konnte." & vbNewLine _
                         & "- Überprüfen Sie das Windows-Ereignisprotokoll auf Fehler.",
                         MsgBoxStyle.OkOnly, "dorvitec auditService")
                End If
            End With
            ' Saving happens only after every folder check has passed.
            SaveSystemConfig(moSystemSettings, Path.Combine(msExecutionPath, msConfigFilename))
        Catch ex As Exception
            moLogger.Error(ex, ex.Message)
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            'Verhinden dass der Dialog geschlossen wird und die Konfigurationsdatei nicht vorhanden ist.
            Me.DialogResult = DialogResult.None
        End Try
        moLogger.Trace("btnOk_Click.EXIT")
    End Sub

    ''' <summary>
    ''' The null check covers a ValueChanged event that fires before the settings are loaded. Unlike
    ''' most edits, this one does not disable OK.
    ''' </summary>
    Private Sub nudPerformancefactor_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudPerformancefactor.ValueChanged
        If moSystemSettings IsNot Nothing Then
            moSystemSettings.Performancefactor = Me.nudPerformancefactor.Value
            mbSettingsChanged = True
        End If
    End Sub

End Class

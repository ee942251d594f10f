<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SystemConfigDialog
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.lblDatasource = New System.Windows.Forms.Label()
        Me.lblInitialCatalog = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.chkWinAuth = New System.Windows.Forms.CheckBox()
        Me.gb = New System.Windows.Forms.GroupBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.chkEncryptAndTrust = New System.Windows.Forms.CheckBox()
        Me.chkExtendTrace = New System.Windows.Forms.CheckBox()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.nudPerformancefactor = New System.Windows.Forms.NumericUpDown()
        Me.lblPerformancefactor = New System.Windows.Forms.Label()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.txtDataFolder = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.txtMaskedTimeout = New System.Windows.Forms.MaskedTextBox()
        Me.lblTimeout = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.txtUserID = New System.Windows.Forms.TextBox()
        Me.btnTest = New System.Windows.Forms.Button()
        Me.txtInitialCatalog = New System.Windows.Forms.TextBox()
        Me.txtDatasource = New System.Windows.Forms.TextBox()
        Me.btnRemoveListenerPrefix = New System.Windows.Forms.Button()
        Me.btnAddLIstenetPrefix = New System.Windows.Forms.Button()
        Me.txtListenerPrefix = New System.Windows.Forms.TextBox()
        Me.lbListenerPrefix = New System.Windows.Forms.ListBox()
        Me.lblListenerprefix = New System.Windows.Forms.Label()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.lblUserID = New System.Windows.Forms.Label()
        Me.btnReset = New System.Windows.Forms.Button()
        Me.btnDefault = New System.Windows.Forms.Button()
        Me.txtLizenz = New System.Windows.Forms.TextBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.gb.SuspendLayout()
        CType(Me.nudPerformancefactor, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnOk
        '
        Me.btnOk.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOk.Enabled = False
        Me.btnOk.Location = New System.Drawing.Point(275, 622)
        Me.btnOk.Margin = New System.Windows.Forms.Padding(4)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(113, 27)
        Me.btnOk.TabIndex = 14
        Me.btnOk.Text = "&Installieren"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(396, 622)
        Me.btnCancel.Margin = New System.Windows.Forms.Padding(4)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(113, 27)
        Me.btnCancel.TabIndex = 15
        Me.btnCancel.Text = "&Beenden"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'lblDatasource
        '
        Me.lblDatasource.AutoSize = True
        Me.lblDatasource.Location = New System.Drawing.Point(12, 33)
        Me.lblDatasource.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblDatasource.Name = "lblDatasource"
        Me.lblDatasource.Size = New System.Drawing.Size(100, 16)
        Me.lblDatasource.TabIndex = 2
        Me.lblDatasource.Text = "MSSQL-Server:"
        '
        'lblInitialCatalog
        '
        Me.lblInitialCatalog.AutoSize = True
        Me.lblInitialCatalog.Location = New System.Drawing.Point(12, 62)
        Me.lblInitialCatalog.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblInitialCatalog.Name = "lblInitialCatalog"
        Me.lblInitialCatalog.Size = New System.Drawing.Size(76, 16)
        Me.lblInitialCatalog.TabIndex = 3
        Me.lblInitialCatalog.Text = "Datenbank:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(41, 130)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(0, 16)
        Me.Label1.TabIndex = 4
        '
        'chkWinAuth
        '
        Me.chkWinAuth.AutoSize = True
        Me.chkWinAuth.Location = New System.Drawing.Point(15, 234)
        Me.chkWinAuth.Margin = New System.Windows.Forms.Padding(4)
        Me.chkWinAuth.Name = "chkWinAuth"
        Me.chkWinAuth.Size = New System.Drawing.Size(242, 20)
        Me.chkWinAuth.TabIndex = 5
        Me.chkWinAuth.Text = "&Windows Authentifikation verwenden"
        Me.chkWinAuth.UseVisualStyleBackColor = True
        '
        'gb
        '
        Me.gb.Controls.Add(Me.Label3)
        Me.gb.Controls.Add(Me.chkEncryptAndTrust)
        Me.gb.Controls.Add(Me.chkExtendTrace)
        Me.gb.Controls.Add(Me.GroupBox5)
        Me.gb.Controls.Add(Me.nudPerformancefactor)
        Me.gb.Controls.Add(Me.lblPerformancefactor)
        Me.gb.Controls.Add(Me.GroupBox4)
        Me.gb.Controls.Add(Me.GroupBox3)
        Me.gb.Controls.Add(Me.txtDataFolder)
        Me.gb.Controls.Add(Me.Label2)
        Me.gb.Controls.Add(Me.GroupBox1)
        Me.gb.Controls.Add(Me.txtMaskedTimeout)
        Me.gb.Controls.Add(Me.lblTimeout)
        Me.gb.Controls.Add(Me.txtPassword)
        Me.gb.Controls.Add(Me.txtUserID)
        Me.gb.Controls.Add(Me.btnTest)
        Me.gb.Controls.Add(Me.txtInitialCatalog)
        Me.gb.Controls.Add(Me.txtDatasource)
        Me.gb.Controls.Add(Me.btnRemoveListenerPrefix)
        Me.gb.Controls.Add(Me.btnAddLIstenetPrefix)
        Me.gb.Controls.Add(Me.txtListenerPrefix)
        Me.gb.Controls.Add(Me.lbListenerPrefix)
        Me.gb.Controls.Add(Me.lblListenerprefix)
        Me.gb.Controls.Add(Me.lblPassword)
        Me.gb.Controls.Add(Me.lblUserID)
        Me.gb.Controls.Add(Me.lblDatasource)
        Me.gb.Controls.Add(Me.chkWinAuth)
        Me.gb.Controls.Add(Me.lblInitialCatalog)
        Me.gb.Location = New System.Drawing.Point(16, 9)
        Me.gb.Margin = New System.Windows.Forms.Padding(4)
        Me.gb.Name = "gb"
        Me.gb.Padding = New System.Windows.Forms.Padding(4)
        Me.gb.Size = New System.Drawing.Size(495, 603)
        Me.gb.TabIndex = 6
        Me.gb.TabStop = False
        Me.gb.Text = "Startparameter"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(360, 126)
        Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(0, 16)
        Me.Label3.TabIndex = 28
        '
        'chkEncryptAndTrust
        '
        Me.chkEncryptAndTrust.AutoSize = True
        Me.chkEncryptAndTrust.Location = New System.Drawing.Point(15, 202)
        Me.chkEncryptAndTrust.Margin = New System.Windows.Forms.Padding(4)
        Me.chkEncryptAndTrust.Name = "chkEncryptAndTrust"
        Me.chkEncryptAndTrust.Size = New System.Drawing.Size(385, 20)
        Me.chkEncryptAndTrust.TabIndex = 27
        Me.chkEncryptAndTrust.Text = "Verbindung verschlüsseln und dem Serverzertifikat vertrauen"
        Me.chkEncryptAndTrust.UseVisualStyleBackColor = True
        '
        'chkExtendTrace
        '
        Me.chkExtendTrace.AutoSize = True
        Me.chkExtendTrace.Location = New System.Drawing.Point(16, 572)
        Me.chkExtendTrace.Margin = New System.Windows.Forms.Padding(4)
        Me.chkExtendTrace.Name = "chkExtendTrace"
        Me.chkExtendTrace.Size = New System.Drawing.Size(244, 20)
        Me.chkExtendTrace.TabIndex = 26
        Me.chkExtendTrace.Text = "erweitertes Trace-Logging aktivieren"
        Me.chkExtendTrace.UseVisualStyleBackColor = True
        '
        'GroupBox5
        '
        Me.GroupBox5.BackColor = System.Drawing.SystemColors.Control
        Me.GroupBox5.Enabled = False
        Me.GroupBox5.Location = New System.Drawing.Point(17, 552)
        Me.GroupBox5.Margin = New System.Windows.Forms.Padding(4)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Padding = New System.Windows.Forms.Padding(4)
        Me.GroupBox5.Size = New System.Drawing.Size(460, 12)
        Me.GroupBox5.TabIndex = 25
        Me.GroupBox5.TabStop = False
        '
        'nudPerformancefactor
        '
        Me.nudPerformancefactor.DecimalPlaces = 2
        Me.nudPerformancefactor.Increment = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.nudPerformancefactor.Location = New System.Drawing.Point(137, 282)
        Me.nudPerformancefactor.Margin = New System.Windows.Forms.Padding(4)
        Me.nudPerformancefactor.Minimum = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.nudPerformancefactor.Name = "nudPerformancefactor"
        Me.nudPerformancefactor.Size = New System.Drawing.Size(185, 22)
        Me.nudPerformancefactor.TabIndex = 24
        Me.nudPerformancefactor.Value = New Decimal(New Integer() {1, 0, 0, 65536})
        '
        'lblPerformancefactor
        '
        Me.lblPerformancefactor.AutoSize = True
        Me.lblPerformancefactor.Location = New System.Drawing.Point(12, 284)
        Me.lblPerformancefactor.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblPerformancefactor.Name = "lblPerformancefactor"
        Me.lblPerformancefactor.Size = New System.Drawing.Size(100, 16)
        Me.lblPerformancefactor.TabIndex = 23
        Me.lblPerformancefactor.Text = "Leistungsfaktor:"
        '
        'GroupBox4
        '
        Me.GroupBox4.BackColor = System.Drawing.SystemColors.Control
        Me.GroupBox4.Enabled = False
        Me.GroupBox4.Location = New System.Drawing.Point(17, 307)
        Me.GroupBox4.Margin = New System.Windows.Forms.Padding(4)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Padding = New System.Windows.Forms.Padding(4)
        Me.GroupBox4.Size = New System.Drawing.Size(460, 12)
        Me.GroupBox4.TabIndex = 22
        Me.GroupBox4.TabStop = False
        '
        'GroupBox3
        '
        Me.GroupBox3.BackColor = System.Drawing.SystemColors.Control
        Me.GroupBox3.Enabled = False
        Me.GroupBox3.Location = New System.Drawing.Point(16, 484)
        Me.GroupBox3.Margin = New System.Windows.Forms.Padding(4)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Padding = New System.Windows.Forms.Padding(4)
        Me.GroupBox3.Size = New System.Drawing.Size(460, 12)
        Me.GroupBox3.TabIndex = 21
        Me.GroupBox3.TabStop = False
        '
        'txtDataFolder
        '
        Me.txtDataFolder.Location = New System.Drawing.Point(16, 525)
        Me.txtDataFolder.Margin = New System.Windows.Forms.Padding(4)
        Me.txtDataFolder.Name = "txtDataFolder"
        Me.txtDataFolder.Size = New System.Drawing.Size(459, 22)
        Me.txtDataFolder.TabIndex = 11
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 504)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(190, 16)
        Me.Label2.TabIndex = 20
        Me.Label2.Text = "Dateiablage-Basisverzeichnis:"
        '
        'GroupBox1
        '
        Me.GroupBox1.BackColor = System.Drawing.SystemColors.Control
        Me.GroupBox1.Enabled = False
        Me.GroupBox1.Location = New System.Drawing.Point(16, 261)
        Me.GroupBox1.Margin = New System.Windows.Forms.Padding(4)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Padding = New System.Windows.Forms.Padding(4)
        Me.GroupBox1.Size = New System.Drawing.Size(460, 12)
        Me.GroupBox1.TabIndex = 18
        Me.GroupBox1.TabStop = False
        '
        'txtMaskedTimeout
        '
        Me.txtMaskedTimeout.Location = New System.Drawing.Point(137, 87)
        Me.txtMaskedTimeout.Margin = New System.Windows.Forms.Padding(4)
        Me.txtMaskedTimeout.Mask = "00"
        Me.txtMaskedTimeout.Name = "txtMaskedTimeout"
        Me.txtMaskedTimeout.Size = New System.Drawing.Size(184, 22)
        Me.txtMaskedTimeout.TabIndex = 2
        '
        'lblTimeout
        '
        Me.lblTimeout.AutoSize = True
        Me.lblTimeout.Location = New System.Drawing.Point(12, 91)
        Me.lblTimeout.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTimeout.Name = "lblTimeout"
        Me.lblTimeout.Size = New System.Drawing.Size(108, 16)
        Me.lblTimeout.TabIndex = 17
        Me.lblTimeout.Text = "Verb. Zeitlimit (s):"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(137, 159)
        Me.txtPassword.Margin = New System.Windows.Forms.Padding(4)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(184, 22)
        Me.txtPassword.TabIndex = 4
        '
        'txtUserID
        '
        Me.txtUserID.Location = New System.Drawing.Point(137, 123)
        Me.txtUserID.Margin = New System.Windows.Forms.Padding(4)
        Me.txtUserID.Name = "txtUserID"
        Me.txtUserID.Size = New System.Drawing.Size(184, 22)
        Me.txtUserID.TabIndex = 3
        '
        'btnTest
        '
        Me.btnTest.Location = New System.Drawing.Point(361, 230)
        Me.btnTest.Margin = New System.Windows.Forms.Padding(4)
        Me.btnTest.Name = "btnTest"
        Me.btnTest.Size = New System.Drawing.Size(113, 27)
        Me.btnTest.TabIndex = 6
        Me.btnTest.Text = "&Test"
        Me.btnTest.UseVisualStyleBackColor = True
        '
        'txtInitialCatalog
        '
        Me.txtInitialCatalog.Location = New System.Drawing.Point(137, 58)
        Me.txtInitialCatalog.Margin = New System.Windows.Forms.Padding(4)
        Me.txtInitialCatalog.Name = "txtInitialCatalog"
        Me.txtInitialCatalog.Size = New System.Drawing.Size(337, 22)
        Me.txtInitialCatalog.TabIndex = 1
        '
        'txtDatasource
        '
        Me.txtDatasource.Location = New System.Drawing.Point(137, 30)
        Me.txtDatasource.Margin = New System.Windows.Forms.Padding(4)
        Me.txtDatasource.Name = "txtDatasource"
        Me.txtDatasource.Size = New System.Drawing.Size(337, 22)
        Me.txtDatasource.TabIndex = 0
        '
        'btnRemoveListenerPrefix
        '
        Me.btnRemoveListenerPrefix.Enabled = False
        Me.btnRemoveListenerPrefix.Location = New System.Drawing.Point(363, 380)
        Me.btnRemoveListenerPrefix.Margin = New System.Windows.Forms.Padding(4)
        Me.btnRemoveListenerPrefix.Name = "btnRemoveListenerPrefix"
        Me.btnRemoveListenerPrefix.Size = New System.Drawing.Size(113, 27)
        Me.btnRemoveListenerPrefix.TabIndex = 10
        Me.btnRemoveListenerPrefix.Text = "&Entfernen"
        Me.btnRemoveListenerPrefix.UseVisualStyleBackColor = True
        '
        'btnAddLIstenetPrefix
        '
        Me.btnAddLIstenetPrefix.Enabled = False
        Me.btnAddLIstenetPrefix.Location = New System.Drawing.Point(363, 344)
        Me.btnAddLIstenetPrefix.Margin = New System.Windows.Forms.Padding(4)
        Me.btnAddLIstenetPrefix.Name = "btnAddLIstenetPrefix"
        Me.btnAddLIstenetPrefix.Size = New System.Drawing.Size(113, 27)
        Me.btnAddLIstenetPrefix.TabIndex = 8
        Me.btnAddLIstenetPrefix.Text = "&Hinzufügen"
        Me.btnAddLIstenetPrefix.UseVisualStyleBackColor = True
        '
        'txtListenerPrefix
        '
        Me.txtListenerPrefix.Location = New System.Drawing.Point(16, 346)
        Me.txtListenerPrefix.Margin = New System.Windows.Forms.Padding(4)
        Me.txtListenerPrefix.Name = "txtListenerPrefix"
        Me.txtListenerPrefix.Size = New System.Drawing.Size(305, 22)
        Me.txtListenerPrefix.TabIndex = 7
        '
        'lbListenerPrefix
        '
        Me.lbListenerPrefix.FormattingEnabled = True
        Me.lbListenerPrefix.ItemHeight = 16
        Me.lbListenerPrefix.Location = New System.Drawing.Point(16, 380)
        Me.lbListenerPrefix.Margin = New System.Windows.Forms.Padding(4)
        Me.lbListenerPrefix.Name = "lbListenerPrefix"
        Me.lbListenerPrefix.Size = New System.Drawing.Size(305, 100)
        Me.lbListenerPrefix.TabIndex = 9
        '
        'lblListenerprefix
        '
        Me.lblListenerprefix.AutoSize = True
        Me.lblListenerprefix.Location = New System.Drawing.Point(12, 325)
        Me.lblListenerprefix.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblListenerprefix.Name = "lblListenerprefix"
        Me.lblListenerprefix.Size = New System.Drawing.Size(105, 16)
        Me.lblListenerprefix.TabIndex = 8
        Me.lblListenerprefix.Text = "Listenerprefix(e):"
        '
        'lblPassword
        '
        Me.lblPassword.AutoSize = True
        Me.lblPassword.Location = New System.Drawing.Point(12, 162)
        Me.lblPassword.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(65, 16)
        Me.lblPassword.TabIndex = 7
        Me.lblPassword.Text = "Passwort:"
        '
        'lblUserID
        '
        Me.lblUserID.AutoSize = True
        Me.lblUserID.Location = New System.Drawing.Point(12, 127)
        Me.lblUserID.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblUserID.Name = "lblUserID"
        Me.lblUserID.Size = New System.Drawing.Size(98, 16)
        Me.lblUserID.TabIndex = 6
        Me.lblUserID.Text = "Anmeldename:"
        '
        'btnReset
        '
        Me.btnReset.Location = New System.Drawing.Point(15, 622)
        Me.btnReset.Margin = New System.Windows.Forms.Padding(4)
        Me.btnReset.Name = "btnReset"
        Me.btnReset.Size = New System.Drawing.Size(113, 27)
        Me.btnReset.TabIndex = 12
        Me.btnReset.Text = "&Neu Laden"
        Me.btnReset.UseVisualStyleBackColor = True
        '
        'btnDefault
        '
        Me.btnDefault.Location = New System.Drawing.Point(136, 622)
        Me.btnDefault.Margin = New System.Windows.Forms.Padding(4)
        Me.btnDefault.Name = "btnDefault"
        Me.btnDefault.Size = New System.Drawing.Size(131, 27)
        Me.btnDefault.TabIndex = 13
        Me.btnDefault.Text = "&Vorgabe-Werte"
        Me.btnDefault.UseVisualStyleBackColor = True
        '
        'txtLizenz
        '
        Me.txtLizenz.BackColor = System.Drawing.SystemColors.Control
        Me.txtLizenz.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtLizenz.Location = New System.Drawing.Point(8, 23)
        Me.txtLizenz.Margin = New System.Windows.Forms.Padding(4)
        Me.txtLizenz.Multiline = True
        Me.txtLizenz.Name = "txtLizenz"
        Me.txtLizenz.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtLizenz.Size = New System.Drawing.Size(479, 66)
        Me.txtLizenz.TabIndex = 15
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.txtLizenz)
        Me.GroupBox2.Location = New System.Drawing.Point(15, 658)
        Me.GroupBox2.Margin = New System.Windows.Forms.Padding(4)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Padding = New System.Windows.Forms.Padding(4)
        Me.GroupBox2.Size = New System.Drawing.Size(495, 97)
        Me.GroupBox2.TabIndex = 16
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Lizenz"
        '
        'SystemConfigDialog
        '
        Me.AcceptButton = Me.btnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(527, 781)
        Me.ControlBox = False
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.btnDefault)
        Me.Controls.Add(Me.btnReset)
        Me.Controls.Add(Me.gb)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOk)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "SystemConfigDialog"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "SystemConfig.xml - dorvitec auditService"
        Me.gb.ResumeLayout(False)
        Me.gb.PerformLayout()
        CType(Me.nudPerformancefactor, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnOk As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents lblDatasource As Label
    Friend WithEvents lblInitialCatalog As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents chkWinAuth As CheckBox
    Friend WithEvents gb As GroupBox
    Friend WithEvents lblListenerprefix As Label
    Friend WithEvents lblPassword As Label
    Friend WithEvents lblUserID As Label
    Friend WithEvents btnRemoveListenerPrefix As Button
    Friend WithEvents btnAddLIstenetPrefix As Button
    Friend WithEvents txtListenerPrefix As TextBox
    Friend WithEvents lbListenerPrefix As ListBox
    Friend WithEvents btnTest As Button
    Friend WithEvents txtPassword As TextBox
    Friend WithEvents txtUserID As TextBox
    Friend WithEvents txtInitialCatalog As TextBox
    Friend WithEvents txtDatasource As TextBox
    Friend WithEvents btnReset As Button
    Friend WithEvents lblTimeout As Label
    Friend WithEvents btnDefault As Button
    Friend WithEvents txtMaskedTimeout As MaskedTextBox
    Friend WithEvents txtLizenz As TextBox
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents txtDataFolder As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents nudPerformancefactor As NumericUpDown
    Friend WithEvents lblPerformancefactor As Label
    Friend WithEvents GroupBox4 As GroupBox
    Friend WithEvents chkExtendTrace As CheckBox
    Friend WithEvents GroupBox5 As GroupBox
    Friend WithEvents chkEncryptAndTrust As CheckBox
    Friend WithEvents Label3 As Label
End Class

Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports auditService
Imports auditService.clsSharedFunctions
Imports Xunit

' The program auditService: its settings screen (under Xvfb), its start as the service manager calls it, SystemConfig.xml,
' the database version step and the daily restart. One collection: they share clsSharedFunctions' state.

Friend Module ServiceTestFiles
    Function NewFolder() As String
        ' Callers delete the folder at the end of their test.
        Dim lsDir As String = Path.Combine(Path.GetTempPath(), "svc_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(lsDir)
        Return lsDir
    End Function

    ''' <summary>
    ''' Builds the settings the way SystemConfig.xml holds them: catalog auditDB, user sa, and the
    ''' password TripleDES-encrypted, as the screen tests later decrypt it. Each prefix becomes one
    ''' Listener, and with no prefixes the list is left as SystemSettings creates it.
    ''' </summary>
    Function Settings(psDataSource As String, psPlainPassword As String, psDataFolder As String, ParamArray psPrefixes() As String) As SystemSettings
        Dim loSettings As New SystemSettings With {.DataSource = psDataSource, .InitialCatalog = "auditDB", .UserID = "sa",
            .Password = helper.CryptoHandler.encryptTripleDES(psPlainPassword), .DataFolder = psDataFolder, .ConnectTimeout = 5}
        For Each lsPrefix As String In psPrefixes
            loSettings.Listeners.Add(New Listener With {.Prefix = lsPrefix})
        Next
        Return loSettings
    End Function

    Function DataSourceOf(poServer As SqlServerStandIn) As String
        ' Only the DataSource part of the fixture's connection string, so the settings aim the
        ' program at the same server the fixture runs.
        Return New SqlConnectionStringBuilder(poServer.ConnectionString).DataSource
    End Function
End Module

<Collection("auditService")>
Public Class SettingsScreenTests
    Implements IClassFixture(Of SqlServerStandIn)

    Private ReadOnly moServer As SqlServerStandIn
    ''' <summary>
    ''' Texts of the message boxes in the order they appeared, filled by RunScreen's timer. xUnit
    ''' builds a new instance for each test, so each test starts with an empty list.
    ''' </summary>
    Private ReadOnly moBoxes As New List(Of String)

    Public Sub New(poServer As SqlServerStandIn)
        moServer = poServer
    End Sub

    Private Shared Function Ctl(Of T As Control)(poForm As Form, psName As String) As T
        ' Find searches nested containers too; Single throws if a name is missing or appears
        ' twice, so a renamed control fails the test at once.
        Return DirectCast(poForm.Controls.Find(psName, True).Single(), T)
    End Function

    ''' <summary>
    ''' ShowDialogEdit on the folder's SystemConfig.xml; the steps run on the screen once it is shown. A timer on the UI
    ''' thread notes the text of each message box and answers it with Yes (OK boxes ignore the answer).
    ''' </summary>
    Private Function RunScreen(psFolder As String, poSteps As Action(Of Form)) As DialogResult
        Dim loForm As New SystemConfigDialog
        Dim loError As Exception = Nothing
        ' A Windows Forms timer, so Tick runs on the UI thread, also while a modal box runs its
        ' own message loop.
        Using loTimer As New Timer With {.Interval = 50}
            AddHandler loTimer.Tick, Sub()
                                         ' ToList takes a snapshot, because answering a box closes
                                         ' it and changes OpenForms while the loop runs.
                                         For Each loBox As Form In Application.OpenForms.Cast(Of Form).ToList()
                                             ' Skips the settings screen and boxes already
                                             ' answered, so each box's text is recorded once.
                                             If loBox Is loForm OrElse loBox.DialogResult <> DialogResult.None Then Continue For
                                             ' The text is read from the box's private msgbox_text
                                             ' field by reflection; a form without that field
                                             ' would fail here.
                                             moBoxes.Add(CStr(loBox.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(loBox)))
                                             loBox.DialogResult = DialogResult.Yes
                                         Next
                                     End Sub
            ' The steps run on Shown, once the screen has loaded the file's values into its
            ' controls.
            AddHandler loForm.Shown, Sub()
                                         Try
                                             poSteps(loForm)
                                         Catch ex As Exception
                                             ' The exception is kept rather than thrown inside the
                                             ' event handler, so the dialog can still close and
                                             ' the failure surfaces after ShowDialogEdit returns.
                                             loError = ex
                                         End Try
                                         ' Steps that leave the form open end it with Cancel, so
                                         ' ShowDialogEdit always returns.
                                         If loForm.DialogResult = DialogResult.None Then loForm.DialogResult = DialogResult.Cancel
                                     End Sub
            loTimer.Start()
            Dim loResult As DialogResult = loForm.ShowDialogEdit(psFolder, "SystemConfig.xml", "")
            ' Rethrown with the original message and as inner exception, so xUnit shows which step
            ' failed.
            If loError IsNot Nothing Then Throw New Exception(loError.Message, loError)
            Return loResult
        End Using
    End Function

    <Fact>
    Public Sub Screen_ShowsTheFile_SavesChangesAndListeners_PasswordEncrypted()
        Dim lsDir As String = NewFolder()
        Dim lsFile As String = Path.Combine(lsDir, "SystemConfig.xml")
        Dim loSettings As SystemSettings = Settings(DataSourceOf(moServer), "Geheim!1", Path.Combine(lsDir, "data"), "http://127.0.0.1:7771/a/", "http://127.0.0.1:7772/b/")
        ' 7 is not the default timeout, so the screen showing "7" proves it read the file.
        loSettings.ConnectTimeout = 7
        SaveSystemConfig(loSettings, lsFile)

        Dim loResult = RunScreen(lsDir, Sub(f)
                                            Assert.Equal(DataSourceOf(moServer), Ctl(Of TextBox)(f, "txtDatasource").Text)
                                            Assert.Equal("sa", Ctl(Of TextBox)(f, "txtUserID").Text)
                                            ' The box shows the decrypted plain password, but
                                            ' masked.
                                            Assert.Equal("Geheim!1", Ctl(Of TextBox)(f, "txtPassword").Text)
                                            Assert.True(Ctl(Of TextBox)(f, "txtPassword").UseSystemPasswordChar)
                                            Assert.Equal("7", Ctl(Of MaskedTextBox)(f, "txtMaskedTimeout").Text)
                                            Assert.Equal({"http://127.0.0.1:7771/a/", "http://127.0.0.1:7772/b/"}, Ctl(Of ListBox)(f, "lbListenerPrefix").Items.Cast(Of String))

                                            Ctl(Of TextBox)(f, "txtUserID").Text = "pruefer"
                                            Ctl(Of MaskedTextBox)(f, "txtMaskedTimeout").Text = "8"
                                            Ctl(Of TextBox)(f, "txtListenerPrefix").Text = "http://127.0.0.1:7773/c/"
                                            ' Adds 7773/c; removing index 0 then drops 7771/a,
                                            ' leaving 7772/b and 7773/c, as the saved file must
                                            ' show.
                                            Ctl(Of Button)(f, "btnAddLIstenetPrefix").PerformClick()
                                            Ctl(Of ListBox)(f, "lbListenerPrefix").SelectedIndex = 0
                                            Ctl(Of Button)(f, "btnRemoveListenerPrefix").PerformClick()
                                            ' After edits OK stays disabled until a connection
                                            ' test passes.
                                            Assert.False(Ctl(Of Button)(f, "btnOk").Enabled)
                                            ' The test against the fixture's server succeeds; its
                                            ' box is the first recorded text, and OK becomes
                                            ' enabled.
                                            Ctl(Of Button)(f, "btnTest").PerformClick()
                                            Assert.True(Ctl(Of Button)(f, "btnOk").Enabled)
                                            ' OK asks whether to save, and the timer answers Yes.
                                            Ctl(Of Button)(f, "btnOk").PerformClick()
                                        End Sub)

        Assert.Equal(DialogResult.OK, loResult)
        ' Exactly these two boxes, in this order, and no others.
        Assert.Equal({"Verbindungstest erfolgreich!", "Die SystemConfig.xml jetzt speichern?"}, moBoxes)
        Dim loSaved = LoadSystemConfig(lsFile, checkScope.TESTSCOPE)
        Assert.Equal("pruefer", loSaved.UserID)
        Assert.Equal(8, loSaved.ConnectTimeout)
        Assert.Equal({"http://127.0.0.1:7772/b/", "http://127.0.0.1:7773/c/"}, loSaved.Listeners.Select(Function(l) l.Prefix))
        ' The file holds the password only encrypted; decrypting the saved value gives the plain
        ' text back.
        Assert.DoesNotContain("Geheim!1", File.ReadAllText(lsFile))
        Assert.Equal("Geheim!1", helper.CryptoHandler.decryptTripleDES(loSaved.Password))
        ' Saving also created the configured data folder.
        Assert.True(Directory.Exists(Path.Combine(lsDir, "data")))
        Directory.Delete(lsDir, True)
    End Sub

    <Fact>
    Public Sub Screen_Defaults_AreShownAndSavedWithPlainDefaultPassword()
        Dim lsDir As String = NewFolder()
        Dim lsFile As String = Path.Combine(lsDir, "SystemConfig.xml")
        ' Any values will do here, since btnDefault replaces them.
        SaveSystemConfig(Settings("127.0.0.1,1", "Geheim!1", lsDir, "http://127.0.0.1:7771/a/"), lsFile)

        RunScreen(lsDir, Sub(f)
                             Ctl(Of Button)(f, "btnDefault").PerformClick()
                             Assert.Equal(Environment.MachineName, Ctl(Of TextBox)(f, "txtDatasource").Text)
                             Assert.Equal("dorvitecAuditDB", Ctl(Of TextBox)(f, "txtInitialCatalog").Text)
                             Assert.Equal("dorvitec_audituser", Ctl(Of TextBox)(f, "txtUserID").Text)
                             Assert.Equal("default", Ctl(Of TextBox)(f, "txtPassword").Text)
                             ' The default password is shown unmasked.
                             Assert.False(Ctl(Of TextBox)(f, "txtPassword").UseSystemPasswordChar)
                             Assert.Equal({"http://*:7771/auditService/"}, Ctl(Of ListBox)(f, "lbListenerPrefix").Items.Cast(Of String))
                             ' the machine's name is no SQL Server here: test and save against the stand-in
                             Ctl(Of TextBox)(f, "txtDatasource").Text = DataSourceOf(moServer)
                             ' No OK click follows, and RunScreen closes the screen with Cancel,
                             ' yet the file read below must hold the defaults.
                             Ctl(Of Button)(f, "btnTest").PerformClick()
                         End Sub)

        Dim loSaved = LoadSystemConfig(lsFile, checkScope.TESTSCOPE)
        ' The default password is stored as plain "default", not encrypted; the default timeout is
        ' 30.
        Assert.Equal("default", loSaved.Password)
        Assert.Equal("dorvitecAuditDB", loSaved.InitialCatalog)
        Assert.Equal(30, loSaved.ConnectTimeout)
        Assert.Equal({"http://*:7771/auditService/"}, loSaved.Listeners.Select(Function(l) l.Prefix))
        Directory.Delete(lsDir, True)
    End Sub

    <Fact>
    Public Sub Screen_FailedConnectionTest_MasksPasswordAndSavesNothing()
        Dim lsDir As String = NewFolder()
        Dim lsFile As String = Path.Combine(lsDir, "SystemConfig.xml")
        ' Port 0 lets the OS pick a free port; stopping the listener leaves a port nothing listens
        ' on, so the connection test fails instead of reaching a server.
        Dim loListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        loListener.Start()
        Dim liClosedPort As Integer = CType(loListener.LocalEndpoint, Net.IPEndPoint).Port
        loListener.Stop()
        ' No prefixes are passed, so Listeners stays as SystemSettings creates it.
        SaveSystemConfig(Settings("127.0.0.1," & liClosedPort, "Geheim!1", lsDir), lsFile)
        Dim lsBefore As String = File.ReadAllText(lsFile)

        RunScreen(lsDir, Sub(f)
                             Ctl(Of TextBox)(f, "txtUserID").Text = "pruefer"
                             Ctl(Of Button)(f, "btnTest").PerformClick()
                             ' A failed test keeps OK disabled.
                             Assert.False(Ctl(Of Button)(f, "btnOk").Enabled)
                         End Sub)

        ' One box only, showing the connection string with the password replaced by ***** and
        ' never in plain text.
        Assert.Single(moBoxes)
        Assert.Contains("ConnectionString: ", moBoxes(0))
        Assert.Contains("Password=*****", moBoxes(0))
        Assert.DoesNotContain("Geheim!1", moBoxes(0))
        ' The file is byte for byte unchanged, though UserID was edited.
        Assert.Equal(lsBefore, File.ReadAllText(lsFile))
        Directory.Delete(lsDir, True)
    End Sub

End Class

<Collection("auditService")>
Public Class ServiceStartTests

    ' OnStart called as stubs/ServiceHost calls it: without a licence in the program folder the service refuses to start.
    <Fact>
    Public Sub OnStart_WithoutLicence_RefusesAndWritesTheEventLog()
        Dim lsLog As String = NewFolder()
        ' With local:<folder>, Mono's EventLog writes its entries as files under that folder,
        ' where the test reads them back.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & lsLog)
        Try
            ' License is the shared field in clsSharedFunctions; clearing it keeps a licence
            ' loaded by an earlier test from letting OnStart pass.
            License = Nothing
            Dim loService As New auditService.auditService()
            ' OnStart is not public, so it is called by reflection; the outer array holds the
            ' single argument, an empty string array.
            GetType(auditService.auditService).GetMethod("OnStart", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(loService, {New String() {}})

            ' Joins every file under the log folder, whatever layout the event log uses.
            Dim lsEntries As String = String.Join(vbLf, Directory.GetFiles(lsLog, "*", SearchOption.AllDirectories).Select(AddressOf File.ReadAllText))
            ' The licence is looked for in Application.StartupPath, the program folder.
            Assert.Contains("Lizenzdatei '" & Path.Combine(Application.StartupPath, LICENSE_FILENAME) & "' nicht gefunden!", lsEntries)
            Assert.Contains("[SVC] Der dorvitec auditServer wurde NICHT gestartet!", lsEntries)
            ' A refused start leaves License unset.
            Assert.Null(License)
        Finally
            ' Restores the variable so later tests write to the normal event log.
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", Nothing)
            Directory.Delete(lsLog, True)
        End Try
    End Sub

End Class

<Collection("auditService")>
Public Class SharedFunctionsTests
    Implements IClassFixture(Of SqlServerStandIn)

    Private ReadOnly moServer As SqlServerStandIn

    Public Sub New(poServer As SqlServerStandIn)
        moServer = poServer
        ' xUnit runs the constructor before each test, so every ProcessDBVersionInfo and restart
        ' call below uses the fixture's server.
        Connectionstring(Settings(DataSourceOf(moServer), "x", ""))
    End Sub

    <Fact>
    Public Sub SystemConfig_SavedAndLoadedBack()
        Dim lsDir As String = NewFolder()
        Dim lsFile As String = Path.Combine(lsDir, "SystemConfig.xml")
        Dim loSettings = Settings("db,1433", "pw", "%ProgramData%\x", "http://127.0.0.1:1/a/", "http://127.0.0.1:2/b/")
        ' Every property gets a value different from its default, so the round trip below catches
        ' a property that is saved or loaded wrongly.
        With loSettings
            .IntegratedSecurity = True : .EncryptAndTrust = True : .Performancefactor = 2.5D : .ActivateMethodTrace = True
            .MaxClSrvTimeDiff = 7 : .ServiceRestartHour = -1 : .ServiceRestartTimer = 5 : .NetworkLibrary = "dbnmpntw"
        End With
        SaveSystemConfig(loSettings, lsFile)
        Dim loLoaded = LoadSystemConfig(lsFile, checkScope.CHANGESETTINGS)
        ' Compares every public property except Listeners by reflection; a property added to
        ' SystemSettings but not saved fails here. Listeners is checked by prefix below.
        For Each loProperty In GetType(SystemSettings).GetProperties().Where(Function(p) p.Name <> "Listeners")
            Assert.Equal(loProperty.GetValue(loSettings), loProperty.GetValue(loLoaded))
        Next
        Assert.Equal({"http://127.0.0.1:1/a/", "http://127.0.0.1:2/b/"}, loLoaded.Listeners.Select(Function(l) l.Prefix))
        Directory.Delete(lsDir, True)
    End Sub

    <Fact>
    Public Sub SystemConfig_ServiceScopeRefusesWithoutLicence()
        Dim lsDir As String = NewFolder()
        ' Default settings are enough; SCMSCOPE wants the licence in the same folder as the config
        ' file, as the expected message shows.
        SaveSystemConfig(New SystemSettings, Path.Combine(lsDir, "SystemConfig.xml"))
        License = Nothing
        Dim loEx = Assert.ThrowsAny(Of Exception)(Function() LoadSystemConfig(Path.Combine(lsDir, "SystemConfig.xml"), checkScope.SCMSCOPE))
        Assert.Equal("Lizenzdatei '" & Path.Combine(lsDir, LICENSE_FILENAME) & "' nicht gefunden!", loEx.Message)
        Directory.Delete(lsDir, True)
    End Sub

    Private Function DatabaseRows() As Long
        ' Counts the rows of the Database kind.
        Return CLng(moServer.Execute("SELECT COUNT(*) FROM [SystemInfos] WHERE Kind = @Kind", New SqlParameter("@Kind", SYSTEMINFO_DATABASE)))
    End Function

    <Fact>
    Public Sub ProcessDBVersionInfo_EmptyDatabase_CreatesTablesAndRecordsVersion()
        ' Drops every table the schema script creates, using the bracketed name the regex
        ' captures, so the next call meets an empty database.
        For Each loTable As Match In Regex.Matches(auditDAO.Schema.Script(), "CREATE TABLE (\[\w+\])")
            moServer.Execute("DROP TABLE " & loTable.Groups(1).Value)
        Next
        Dim liVersion As Integer = -1
        ' The version is passed by reference and comes back as DATABASE_VERSION.
        ProcessDBVersionInfo(liVersion)
        Assert.Equal(DATABASE_VERSION, liVersion)
        Assert.Equal(1L, DatabaseRows())
        Assert.Equal(DATABASE_VERSION.ToString, moServer.Execute("SELECT Version FROM [SystemInfos]"))
        ' Tables were recreated, and Users is empty.
        Assert.Equal(0L, CLng(moServer.Execute("SELECT COUNT(*) FROM [Users]")))
    End Sub

    <Fact>
    Public Sub ProcessDBVersionInfo_CurrentDatabase_KeepsItsRecord()
        Dim liVersion As Integer = -1
        ProcessDBVersionInfo(liVersion)
        Dim loID = moServer.Execute("SELECT ID FROM [SystemInfos] WHERE Kind = @Kind", New SqlParameter("@Kind", SYSTEMINFO_DATABASE))
        liVersion = -1
        ' A second run against a current database keeps its single row: the ID read before must
        ' match the one read after.
        ProcessDBVersionInfo(liVersion)
        Assert.Equal(DATABASE_VERSION, liVersion)
        Assert.Equal(1L, DatabaseRows())
        Assert.Equal(loID, moServer.Execute("SELECT ID FROM [SystemInfos] WHERE Kind = @Kind", New SqlParameter("@Kind", SYSTEMINFO_DATABASE)))
    End Sub

    ' A database newer than the program stops the service: OnStart stops on an error text containing "[DB".
    <Fact>
    Public Sub ProcessDBVersionInfo_NewerDatabase_GivesDBError()
        ' Makes sure the tables and the Database row exist; the literal 0 is passed by reference
        ' through a temporary.
        ProcessDBVersionInfo(0)
        ' Stores a version one above the program's own.
        moServer.Execute("UPDATE [SystemInfos] SET Version = @Version WHERE Kind = @Kind",
                         New SqlParameter("@Version", (DATABASE_VERSION + 1).ToString), New SqlParameter("@Kind", SYSTEMINFO_DATABASE))
        Try
            Dim loEx = Assert.ThrowsAny(Of Exception)(Sub() ProcessDBVersionInfo(0))
            Assert.StartsWith("[DB] Die Datenbankversion " & (DATABASE_VERSION + 1), loEx.Message)
        Finally
            ' Removes every SystemInfos row, so later tests do not meet the newer version.
            moServer.Execute("DELETE FROM [SystemInfos]")
        End Try
    End Sub

    Private Shared Sub ResetRestartDay()
        ' The private shared mdRestartDoneOn is set to Date.MinValue, so a call in the configured
        ' hour counts as no restart done yet.
        GetType(clsSharedFunctions).GetField("mdRestartDoneOn", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Date.MinValue)
    End Sub

    <Fact>
    Public Sub DoServiceRestart_OnceInTheConfiguredHour()
        ResetRestartDay()
        Dim liHour As Integer = Now.Hour
        ' Another hour gives False: at 23:xx, (23 + 1) Mod 24 = 0. -1 never matches; the current
        ' hour gives True once and False on the repeat.
        Assert.False(DoServiceRestart((liHour + 1) Mod 24))
        Assert.False(DoServiceRestart(-1))
        Assert.True(DoServiceRestart(liHour))
        Assert.False(DoServiceRestart(liHour))
    End Sub

    ' As OnStart calls it before the timer: a start within the restart hour does not restart again; an hour that never
    ' comes turns the timer off.
    <Fact>
    Public Sub CheckServiceRestartHour_StartInRestartHourAndInvalidHour()
        ResetRestartDay()
        Dim liStartHour As Integer = Now.Hour
        Dim liHour As Integer = liStartHour
        ' A valid hour comes back unchanged by reference, but marks the restart as done, so
        ' DoServiceRestart in that hour gives False.
        clsSharedFunctions.CheckServiceRestartHour(liHour)
        Assert.Equal(liStartHour, liHour)
        Assert.False(DoServiceRestart(liHour))
        Dim liInvalid As Integer = 24
        clsSharedFunctions.CheckServiceRestartHour(liInvalid)
        ' 24 is outside 0–23 and comes back as -1.
        Assert.Equal(-1, liInvalid)
    End Sub

End Class

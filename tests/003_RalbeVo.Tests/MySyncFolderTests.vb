Imports RalbeVo

''' <summary>MySyncFolder: its loader, wizard, settings window and problem-file list against the stand-in storage service and the engine.</summary>
Public Class MySyncFolderTests
    Inherits ProgramTests

    Private ReadOnly Desktop As String = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
    Private ReadOnly Shortcut As String = IO.Path.Combine(Desktop, "MySyncFolder.lnk")
    ''' <summary>Where the engine keeps the users' sync folders on this machine.</summary>
    Private ReadOnly SyncRoot As String

    Public Sub New(ByVal service As StorageServiceFixture)
        MyBase.New(service)
        SyncRoot = IO.Path.GetFullPath(IO.Path.Combine(PF.GetSystemDefaultDisk(), "BRIVERIA WebStorage"))
        IO.Directory.CreateDirectory(Desktop)
        IO.File.Delete(Shortcut)
        If IO.Directory.Exists(SyncRoot) Then IO.Directory.Delete(SyncRoot, True)
    End Sub

    Private Function MySyncFolder(ByVal id As String) As String
        Return IO.Path.Combine(SyncRoot, id, "MySyncFolder") & IO.Path.DirectorySeparatorChar
    End Function

    Private Sub RunMySyncFolder(ByVal ParamArray steps As Action(Of Form)())
        WindowDriver.RunLoader(Sub() Call New MySyncFolderLoader().Show(), steps)
    End Sub

    Private Overloads Sub StoreCredentials(ByVal id As String, ByVal pwd As String)
        StoreCredentials(id, pwd, "MySyncFolderSetting", "MySyncFolder")
    End Sub

    <Fact>
    Public Sub FirstRunSignsInThenMakesTheMySyncFolderThatTheEngineSyncs()
        Installed()
        Dim unverified As String = "unverified." & Guid.NewGuid().ToString("N").Substring(0, 8) & "@example.com"
        Assert.True(ServerAPI.GetServerAPI(PF).NewRegister(unverified, "password1", "Test"))
        Dim titles As New List(Of String)
        Dim seen As New List(Of String)
        Dim intro As Action(Of Form) = Sub(f)
                                           titles.Add(WindowDriver.Find(f, "Label_Title").Text)
                                           WindowDriver.Click(f, "PictureBox_Next")
                                       End Sub
        RunMySyncFolder(intro, intro, intro, intro,
            Sub(f) SignIn(f, Seeded, "wrong password"),
            Sub(f) seen.Add(WindowDriver.Answer(f)),
            Sub(f) SignIn(f, unverified, "password1"),
            Sub(dialog)
                Service.OpenVerificationMail(unverified)
                dialog.AcceptButton.PerformClick()
            End Sub)
        Assert.Equal({"MySync_guide_step1_title", "MySync_guide_step3_title", "MySync_guide_step4_title", "MySync_guide_step5_title"}.Select(Function(k) PF.GetWording(k, True)), titles)
        Assert.Equal({PF.GetWording("FormLogin_Label_Loginfail", True)}, seen)
        Assert.True(PF.CheckFunctionWizardHadRun("MySyncFolderSetting", "MySyncFolder"))

        ' The folder, its guide and the desktop shortcut to it; the engine syncs that same folder.
        Dim guide As String = IO.File.ReadAllText(PF.WorkFolder & "How to Sync files.html")
        Assert.Equal(guide, IO.File.ReadAllText(MySyncFolder(unverified) & "How to Sync files.html"))
        Assert.True(IO.File.Exists(IO.Path.Combine(Shortcut, "How to Sync files.html")))
        Dim synced As String = IO.Path.Combine(Service.Data, "storage", unverified, "sync", "MySyncFolder", "How to Sync files.html")
        Assert.True(Within(60, Function() IO.File.Exists(synced) AndAlso IO.File.ReadAllText(synced) = guide))
    End Sub

    <Fact>
    Public Sub RegisteringChecksTheFieldsThenTheVerificationMail()
        Dim id As String = "new." & Guid.NewGuid().ToString("N").Substring(0, 8) & "@example.com"
        Dim seen As New List(Of String)
        Dim nextPage As Action(Of Form) = Sub(f) WindowDriver.Click(f, "PictureBox_Next")
        RunMySyncFolder(nextPage, nextPage, nextPage, nextPage,
            Sub(f) Register(f, "a@example", "short", "other"),
            Sub(f) seen.Add(WindowDriver.Answer(f)),
            Sub(f) Register(f, id, "password1", "password1"),
            Sub(dialog) VerifyAfterAWhile(dialog, Service, id))
        Assert.Equal({PF.GetWording("FormSetAccountInfo_emailMsg", True) & vbCrLf & PF.GetWording("FormSetAccountInfo_Label_Help7", True) & vbCrLf & PF.GetWording("FormSetAccountInfo_pwdMsg", True)}, seen)
        Assert.Equal(id, PF.GetUID)
        Assert.True(IO.Directory.Exists(MySyncFolder(id)))
    End Sub

    <Fact>
    Public Sub LaterRunsOpenOnTheStatusTheEngineWritesAndSyncNowAsksForAReload()
        StoreCredentials(Seeded, "password1")
        WriteUser("File\OnProcessingMySyncFolderFile", "FilePath", MySyncFolder(Seeded) & "big.iso")
        WriteUser("File\OnProcessingMySyncFolderFile", "FileSize", "400")
        WriteUser("File\OnProcessingMySyncFolderFile", "ProcessedSize", "100")
        WriteUser("File\OnProcessingMySyncFolderFile", "Direction", "Upload")
        WriteUser("RecentSyncFiles\Files", "1", "a.txt|2026/12/15 10:00|" & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("Laptop")))
        WriteUser("RecentSyncFiles\Files", "2", "not three parts")
        WriteUser("RecentSyncFiles\Files", "3", "b.txt|2026/12/15 09:00|not base64")
        Dim first, later As String(), rows As String() = Nothing, reload As String = ""
        RunMySyncFolder(
            Sub(f)
                Assert.True(WindowDriver.Find(f, "TabPage_Status").Visible)
                first = {"Label_SyncNowFileName", "Label_NowSync_PV", "Label_SyncNowFileNameL"}.Select(Function(n) WindowDriver.Find(f, n).Text).ToArray()
                rows = CType(WindowDriver.Find(f, "ListView_LastSyncFile"), LidorSystems.IntegralUI.Lists.ListView).Items.Cast(Of LidorSystems.IntegralUI.Lists.ListViewItem)().Select(Function(i) String.Join(" ", i.SubItems.Cast(Of LidorSystems.IntegralUI.Lists.ListViewSubItem)().Select(Function(s) s.Text))).ToArray()
                WriteUser("File\OnProcessingMySyncFolderFile", "ProcessedSize", "300")
                Within(5, Function() WindowDriver.Find(f, "Label_NowSync_PV").Text = "75 %")
                later = {WindowDriver.Find(f, "Label_NowSync_PV").Text, CType(WindowDriver.Find(f, "ProgressBar_NowSync"), LidorSystems.IntegralUI.Controls.ProgressBar).Value}
                WindowDriver.Click(f, "PictureBox_SyncNow")
                reload = Registry.CurrentUser.OpenSubKey(YoStore & "\" & Seeded & "\BackupSetting").GetValue("DBNeedReload")
                f.Close()
            End Sub)
        Assert.Equal({"big.iso", "25 %", PF.GetWording("MySync_NowSyncingAction_Upload", True)}, first)
        Assert.Equal({"a.txt 2026/12/15 10:00 Laptop", "b.txt 2026/12/15 09:00 not base64"}, rows)
        Assert.Equal({"75 %", "75"}, later)
        Assert.Equal("1", reload)
    End Sub

    <Fact>
    Public Sub TheProblemFilesLinkListsThemAndRestartSyncClearsThemAndStartsTheEngine()
        StoreCredentials(Seeded, "password1")
        Installed()
        PF.DisableSync = True
        WriteUser("ProblemFiles\Sync", MySyncFolder(Seeded) & "big.iso", "2026/12/15 10:00|221")
        WriteUser("ProblemFiles\Sync", MySyncFolder(Seeded) & "gone.txt", "2026/12/15 10:01|-10")
        WriteUser("ProblemFiles\Sync", MySyncFolder(Seeded) & "a:b.txt", "2026/12/15 10:02|213")
        Dim linkText As String = "", laterText As String = "", rows As String() = Nothing, others As String = "", reload As String = ""
        RunMySyncFolder(
            Sub(f)
                Dim link As LinkLabel = WindowDriver.Find(f, "LinkLabel_ProblemFiles")
                linkText = link.Text
                WriteUserElsewhere("ProblemFiles\Sync", MySyncFolder(Seeded) & "late.bin", "2026/12/15 11:00|221")
                Within(10, Function() link.Text <> linkText)
                laterText = link.Text
                WindowDriver.Raise(link, "OnLinkClicked", New LinkLabelLinkClickedEventArgs(link.Links(0)))
            End Sub,
            Sub(log)
                Dim restart As Button = WindowDriver.Find(log, "Button_SyncNow")
                Within(5, Function() restart.Enabled)
                rows = CType(WindowDriver.Find(log, "ListView1"), ListView).Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(1).Text & " " & i.SubItems(2).Text & " " & i.SubItems(3).Text & " " & i.SubItems(4).Text).OrderBy(Function(r) r).ToArray()
                others = WindowDriver.Find(log, "Label_Error").Text
                restart.PerformClick()
                reload = Registry.CurrentUser.OpenSubKey(YoStore & "\" & Seeded & "\BackupSetting").GetValue("DBNeedReload")
            End Sub,
            Sub(f) f.Close())
        Assert.Equal(PF.GetWording("File_log_general_sync", True).Replace("%value%", "3") & PF.GetWording("Form_status_syncfinish_viewdetail", True), linkText)
        Assert.Equal(PF.GetWording("File_log_general_sync", True).Replace("%value%", "4") & PF.GetWording("Form_status_syncfinish_viewdetail", True), laterText)
        Dim folder As String = MySyncFolder(Seeded).TrimEnd("/"c)
        Assert.Equal({"big.iso " & folder & " " & PF.GetWording("File_log_reason6", True) & " " & PF.GetWording("Normal_CurrentPackage2", True),
                      "gone.txt " & folder & " " & PF.GetWording("File_log_reason4", True) & " " & PF.GetWording("File_log_solution4", True),
                      "late.bin " & folder & " " & PF.GetWording("File_log_reason6", True) & " " & PF.GetWording("Normal_CurrentPackage2", True)}, rows)
        Assert.Equal(PF.GetWording("File_log_general_sync", True).Replace("%value%", "1"), others)
        Assert.Equal(0, Registry.CurrentUser.OpenSubKey(YoStore & "\" & Seeded & "\ProblemFiles\Sync").ValueCount)
        Assert.False(PF.DisableSync)
        Assert.Equal("1", reload)
        Assert.True(Within(10, Function() Engines().Count > 0))
    End Sub

    <Fact>
    Public Sub AdvancedSettingsConfirmTurningAutoSyncOffAndApplyStoresThemAndTheShortcut()
        StoreCredentials(Seeded, "password1")
        PF.CreateMySyncFolderShortcut = True
        Dim check As Func(Of Form, String, CheckBox) = Function(f, n) WindowDriver.Find(f, n)
        Dim names As String() = {"CheckBox_AutoSync", "CheckBox_ShowPop", "CheckBox_CreateShortcut", "CheckBox_ShowOverlayIcon"}
        Dim shown As Boolean() = Nothing, asked As New List(Of String), keptOn As Boolean
        Dim shortcuts As New List(Of Boolean), applyAfter As Boolean = True
        RunMySyncFolder(
            Sub(f)
                shortcuts.Add(IO.Directory.Exists(Shortcut))
                CType(WindowDriver.Find(f, "TabControl_MySyncFolder"), LidorSystems.IntegralUI.Containers.TabControl).SelectedPage = WindowDriver.Find(f, "TabPage_AdvSetting")
                shown = names.Select(Function(n) check(f, n).Checked).ToArray()
                check(f, "CheckBox_AutoSync").Checked = False
            End Sub,
            Sub(question) asked.Add(WindowDriver.Answer(question, "No")),
            Sub(f)
                keptOn = check(f, "CheckBox_AutoSync").Checked
                check(f, "CheckBox_AutoSync").Checked = False
            End Sub,
            Sub(question) asked.Add(WindowDriver.Answer(question, "Yes")),
            Sub(f)
                For Each n As String In names.Skip(1)
                    check(f, n).Checked = False
                Next
                WindowDriver.Click(f, "Button_Apply1")
                shortcuts.Add(IO.Directory.Exists(Shortcut))
                applyAfter = WindowDriver.Find(f, "Button_Apply1").Enabled
                check(f, "CheckBox_CreateShortcut").Checked = True
                WindowDriver.Click(f, "Button_Apply1")
                shortcuts.Add(IO.Directory.Exists(Shortcut))
                f.Close()
            End Sub)
        Assert.Equal({True, True, True, True}, shown)
        Assert.Equal({PF.GetWording("MySync_DisableAutoSyncW", True), PF.GetWording("MySync_DisableAutoSyncW", True)}, asked)
        Assert.True(keptOn)
        Assert.Equal({True, False, True}, shortcuts)
        Assert.False(applyAfter)
        Assert.True(PF.DisableSyncAutomation)
        Assert.False(PF.ShowMySyncFolderPopUP)
        Assert.True(PF.HideSyncOverlayIcon)
    End Sub

    <Fact>
    Public Sub MovingTheMySyncFolderRefusesShortAndBackedUpPathsAndWaitsForTheScan()
        StoreCredentials(Seeded, "password1")
        Installed()
        Dim backedUp As String = IO.Directory.CreateDirectory(IO.Path.Combine(Service.Data, "backed-up")).FullName
        PF.Backup_AddRule(backedUp)
        Dim chosen As String = IO.Directory.CreateDirectory(IO.Path.Combine(Service.Data, "chosen")).FullName
        Dim records As String = IO.Path.Combine(IO.Directory.CreateDirectory(PF.GetSystemDefaultDisk() & "aws").FullName, "record")
        IO.File.WriteAllText(records, "")
        WriteUser("Stat", "SyncScanStatus", "1")
        Dim shown As New List(Of String), seen As New List(Of String), storedWhileScanning As String = Nothing
        Dim browse As Func(Of String, Action(Of Form)) =
            Function(path) Sub(f)
                                shown.Add(WindowDriver.Find(f, "TextBox_MySyncFolderPath").Text)
                                WizardSteps.Browse(f, "Button_Browse", path)
                            End Sub
        Dim ok As Action(Of Form) = Sub(dialog) dialog.AcceptButton.PerformClick()
        RunMySyncFolder(
            browse("/"), ok,
            browse(backedUp), ok, Sub(box) seen.Add(WindowDriver.Answer(box)),
            browse(chosen), ok,
            Sub(f)
                shown.Add(WindowDriver.Find(f, "TextBox_MySyncFolderPath").Text)
                WindowDriver.Click(f, "Button_Apply2")
            End Sub,
            Sub(box) seen.Add(WindowDriver.Answer(box)),
            Sub(f)
                storedWhileScanning = PF.MySyncFolderState_MySyncFolderPath
                WriteUser("Stat", "SyncScanStatus", "0")
                WindowDriver.Click(f, "Button_Apply2")
                f.Close()
            End Sub)
        Assert.Equal({MySyncFolder(Seeded), MySyncFolder(Seeded), MySyncFolder(Seeded), chosen}, shown)
        Assert.Equal({PF.GetWording("Form_backup_notsync", True), PF.GetWording("MySync_ChangeMySyncButSyncing", True)}, seen)
        Assert.Equal("", storedWhileScanning)
        Assert.Equal(chosen, PF.MySyncFolderState_MySyncFolderPath)
        Assert.False(IO.File.Exists(records))
        Assert.True(Within(10, Function() Engines().Count > 0))
    End Sub

    <Fact>
    Public Sub TheWizardAndTheSettingsWindowAreDraggedByTheirTitles()
        Dim wizard As List(Of Point) = Nothing, settings As List(Of Point) = Nothing
        RunMySyncFolder(Sub(f) wizard = DragByTitleAndBackground(f))
        StoreCredentials(Seeded, "password1")
        RunMySyncFolder(Sub(f) settings = DragByTitleAndBackground(f))
        Assert.Equal({New Point(200, 160), New Point(200, 160)}, wizard)
        Assert.Equal(wizard, settings)
    End Sub

End Class

Imports System.Data.SQLite
Imports System.Reflection
Imports GalviZo
Imports Lists = LidorSystems.IntegralUI.Lists

''' <summary>Backup: its loader, wizard, settings window and problem-file list against the stand-in storage service and the engine.</summary>
Public Class BackupProgramTests
    Inherits ProgramTests

    ''' <summary>Folders and files the tests back up, inside the service's data folder.</summary>
    Private ReadOnly Items As String

    Public Sub New(ByVal service As StorageServiceFixture)
        MyBase.New(service)
        Items = IO.Path.Combine(service.Data, "Items-" & Guid.NewGuid().ToString("N"))
        ' The wizard's folder page leaves an empty legacy database where it looked for one.
        IO.File.Delete(PF.TempFolder & "client.db")
    End Sub

    Private Sub RunBackup(ByVal ParamArray steps As Action(Of Form)())
        WindowDriver.RunLoader(Sub() Call New BackupLoader().Show(), steps)
    End Sub

    Private Overloads Sub StoreCredentials(ByVal id As String, ByVal pwd As String)
        StoreCredentials(id, pwd, "BackupSetting", "Backup")
    End Sub

    Private Function Folder(ByVal name As String) As String
        Return IO.Directory.CreateDirectory(IO.Path.Combine(Items, name)).FullName
    End Function

    Private Shared ReadOnly OK As Action(Of Form) = Sub(dialog) dialog.AcceptButton.PerformClick()

    Private Shared Sub ShowTab(ByVal f As Form, ByVal page As String)
        CType(WindowDriver.Find(f, "TabControl_Backup"), LidorSystems.IntegralUI.Containers.TabControl).SelectedPage = WindowDriver.Find(f, page)
    End Sub

    Private Shared Function Rules(ByVal f As Form) As Lists.ListView
        Return WindowDriver.Find(f, "ListView_Rules")
    End Function

    ''' <summary>The rows of the backed-up items (path, backed-up size, total size), by path: Mono's registry keeps no order of the stored rules.</summary>
    Private Shared Function Rows(ByVal f As Form) As String()
        Return Rules(f).Items.Cast(Of Lists.ListViewItem)().Select(Function(i) String.Join("|", i.SubItems(1).Text, i.SubItems(2).Text, i.SubItems(3).Text)).OrderBy(Function(r) r).ToArray()
    End Function

    ''' <summary>Clicks the control in a row's cell, as the mouse does: the first click selects the row, the next one the cell.</summary>
    Private Shared Sub ClickCell(ByVal f As Form, ByVal path As String, ByVal column As Integer)
        Dim row As Lists.ListViewItem = Rules(f).Items.Cast(Of Lists.ListViewItem)().First(Function(i) i.SubItems(1).Text.EndsWith(path))
        If Rules(f).SelectedItem IsNot row Then WindowDriver.Raise(row.SubItems(0).Control, "OnClick", EventArgs.Empty)
        WindowDriver.Raise(row.SubItems(column).Control, "OnClick", EventArgs.Empty)
    End Sub

    Private Function StoredRules() As String()
        Return PF.Backup_GetRuleListFromRuletable().Values.Cast(Of String)().OrderBy(Function(r) r).ToArray()
    End Function

    <Fact>
    Public Sub FirstRunTakesTheChosenFoldersAndTheOldRulesThenSignsInAndOpensTheSettings()
        Installed()
        Dim chosen As String = Folder("chosen")
        Dim old As String() = {Folder("old1"), Folder("old2")}
        IO.Directory.CreateDirectory(PF.TempFolder)
        Using conn As New SQLiteConnection("Data Source=" & PF.TempFolder & "client.db")
            conn.Open()
            Call New SQLiteCommand("CREATE TABLE RuleTable(id INTEGER, FullPath TEXT)", conn).ExecuteNonQuery()
            For i As Integer = 0 To 1
                Dim insert As New SQLiteCommand("INSERT INTO RuleTable VALUES (@id, @path)", conn)
                insert.Parameters.AddWithValue("@id", i + 1)
                insert.Parameters.AddWithValue("@path", old(i))
                insert.ExecuteNonQuery()
            Next
        End Using
        Dim unverified As String = "unverified." & Guid.NewGuid().ToString("N").Substring(0, 8) & "@example.com"
        Assert.True(ServerAPI.GetServerAPI(PF).NewRegister(unverified, "password1", "Test"))
        Dim titles As New List(Of String), shown As New List(Of String), oldOffered As Boolean, settings As Form = Nothing
        Dim nextPage As Action(Of Form) = Sub(f)
                                              titles.Add(WindowDriver.Find(f, "Label_Title").Text)
                                              WindowDriver.Click(f, "PictureBox_Next")
                                          End Sub
        Dim pick As Func(Of String, Action(Of Form)) = Function(path) Sub(f)
                                                                          shown.Add(WindowDriver.Find(f, "TextBox_UserSelect").Text)
                                                                          Browse(f, "Button_UserSelect", path)
                                                                      End Sub
        RunBackup(nextPage,
            Sub(f)
                oldOffered = CType(WindowDriver.Find(f, "CheckBox_OldDBSetting"), CheckBox).Checked AndAlso WindowDriver.Find(f, "CheckBox_OldDBSetting").Visible
                CType(WindowDriver.Find(f, "CheckBox_Desktop"), CheckBox).Checked = True
                pick("/")(f)
            End Sub, OK,
            pick(chosen), OK,
            Sub(f)
                shown.Add(WindowDriver.Find(f, "TextBox_UserSelect").Text & " " & CType(WindowDriver.Find(f, "CheckBox_UserSelect"), CheckBox).Checked)
                nextPage(f)
            End Sub,
            nextPage, nextPage, nextPage,
            Sub(f) SignIn(f, unverified, "password1"),
            Sub(dialog)
                Service.OpenVerificationMail(unverified)
                dialog.AcceptButton.PerformClick()
            End Sub,
            Sub(f)
                settings = f
                f.Close()
            End Sub)
        Assert.Equal({"Backup_guide_step1_title", "Backup_guide_step2_title", "Backup_guide_step3_title", "Backup_guide_step4_title", "Backup_guide_step5_title"}.Select(Function(k) PF.GetWording(k, True)), titles)
        Assert.True(oldOffered)
        Assert.Equal({"", "", chosen & " True"}, shown)
        Assert.IsType(Of BackupSetting)(settings)
        Assert.Equal({chosen, Environment.GetFolderPath(Environment.SpecialFolder.Desktop), old(0), old(1)}.OrderBy(Function(r) r), StoredRules())
        Assert.False(IO.File.Exists(PF.TempFolder & "client.db"))
        Assert.True(PF.Backup_Enable)
        Assert.True(PF.CheckFunctionWizardHadRun("BackupSetting", "Backup"))
        Assert.Equal(unverified, PF.GetUID)
        Assert.True(Within(10, Function() Engines().Count > 0))
    End Sub

    <Fact>
    Public Sub RegisteringChecksTheFieldsThenTheVerificationMail()
        Dim id As String = "new." & Guid.NewGuid().ToString("N").Substring(0, 8) & "@example.com"
        Dim seen As New List(Of String), skipped As Boolean()
        Dim nextPage As Action(Of Form) = Sub(f) WindowDriver.Click(f, "PictureBox_Next")
        RunBackup(nextPage,
            Sub(f)
                Dim check As Func(Of String, Boolean) = Function(n) WindowDriver.Find(f, n).Enabled
                CType(WindowDriver.Find(f, "RadioButton_Skip"), RadioButton).Checked = True
                skipped = {check("CheckBox_MyDoc"), check("PictureBox_Next")}
                CType(WindowDriver.Find(f, "Label_Step2_Des1"), RadioButton).Checked = True
                CType(WindowDriver.Find(f, "CheckBox_MyDoc"), CheckBox).Checked = True
                nextPage(f)
            End Sub,
            nextPage, nextPage, nextPage,
            Sub(f) Register(f, "a@example", "short", "other"),
            Sub(f) seen.Add(WindowDriver.Answer(f)),
            Sub(f) Register(f, id, "password1", "password1"),
            Sub(dialog) VerifyAfterAWhile(dialog, Service, id),
            Sub(f) f.Close())
        Assert.Equal({False, True}, skipped)
        Assert.Equal({PF.GetWording("FormSetAccountInfo_emailMsg", True) & vbCrLf & PF.GetWording("FormSetAccountInfo_Label_Help7", True) & vbCrLf & PF.GetWording("FormSetAccountInfo_pwdMsg", True)}, seen)
        Assert.Equal(id, PF.GetUID)
        Assert.Equal({Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)}, StoredRules())
    End Sub

    <Fact>
    Public Sub SignInAnswersEachRefusalAsTheLoginCodeSays()
        Dim seen As New List(Of String), quiet As Boolean, codeAsked As New List(Of Boolean)
        Dim nextPage As Action(Of Form) = Sub(f) WindowDriver.Click(f, "PictureBox_Next")
        Try
            RunBackup(New Action(Of Form)() {nextPage, nextPage, nextPage, nextPage, nextPage,
                Sub(f) SignIn(f, "", ""),
                Sub(box) seen.Add(WindowDriver.Answer(box)),
                Sub(f)
                    SignIn(f, Seeded, "wrong password")
                    quiet = Not WindowDriver.Find(f, "TextBox_OTP").Visible AndAlso Not WindowDriver.Find(f, "LinkLabel_LoginLock").Visible
                End Sub}.Concat(NoServiceThenCodeSteps(Service, seen, codeAsked)).Concat({Sub(f) f.Close()}).ToArray())
        Finally
            Service.SetCode("")
        End Try
        Assert.True(quiet)
        Assert.Equal({True}, codeAsked)
        Assert.Equal({PF.GetWording("FormLogin_Label_Loginfail", True), PF.GetWording("Msg_NotConnection", True), PF.GetWording("otp.authfail", True)}, seen)
        Assert.Equal(Seeded, PF.GetUID)
    End Sub

    <Fact>
    Public Sub TheStatusShowsWhatTheEngineWritesEverySecondAndPausesAndResumes()
        StoreCredentials(Seeded, "password1")
        PF.Backup_Enable = True
        PF.Backup_FirstRun = 1
        For Each v As String() In {({"ProcessedFiles", "3"}), ({"TotalFiles", "5"}), ({"ProcessedSize", "1048576"}), ({"TotalSize", "4194304"}), ({"BackupScanStatus", "1"}), ({"UploadBps", "100000"})}
            WriteUser("Stat", v(0), v(1))
        Next
        WriteUser("File\OnProcessingBackupFile", "FilePath", "/data/big.iso")
        WriteUser("File\OnProcessingBackupFile", "FileSize", "4096")
        WriteUser("File\OnProcessingBackupFile", "ProcessedSize", "1024")
        Dim labels As String() = {"Label_AB_BackedUp", "Label_AB_Pending", "Label_AB_PV", "Label_NowBackupFile", "Label_NowBackupFileSize", "Label_NB_PV", "Label_Backup_NowState"}
        Dim first, later As String(), paused, resumed As String, reload As String = ""
        RunBackup(
            Sub(f)
                first = labels.Select(Function(n) WindowDriver.Find(f, n).Text).ToArray()
                WriteUser("File\OnProcessingBackupFile", "ProcessedSize", "3072")
                Within(5, Function() WindowDriver.Find(f, "Label_NB_PV").Text = "75 %")
                later = {WindowDriver.Find(f, "Label_NB_PV").Text, CType(WindowDriver.Find(f, "ProgressBar_NowBackup"), LidorSystems.IntegralUI.Controls.ProgressBar).Value}
                WindowDriver.Click(f, "PictureBox_PauseBackup")
                Within(5, Function() WindowDriver.Find(f, "Label_Backup_NowState").Text.Contains("3 MB"))
                paused = PF.Backup_Enable & " " & WindowDriver.Find(f, "Label_Backup_NowState").Text
                WindowDriver.Click(f, "PictureBox_PauseBackup")
                resumed = PF.Backup_Enable
                reload = Registry.CurrentUser.OpenSubKey(YoStore & "\" & Seeded & "\BackupSetting").GetValue("DBNeedReload")
                f.Close()
            End Sub)
        Dim files As Func(Of String, String, String, String) = Function(label, n, size) PF.GetWording(label, True) & PF.GetWording("FilesAndSize", True).Replace("%value1%", n).Replace("%value2%", size)
        Assert.Equal({files("lb_BackedUp", "3", "1 MB"), files("lb_Pending", "2", "3 MB"), "25 %", "big.iso", "1 KB / 4 KB", "25 %",
                      PF.GetWording("Backup_EstimatedTime", True).Replace("%value%", "< 1")}, first)
        Assert.Equal({"75 %", "75"}, later)
        Assert.Equal("False " & PF.GetWording("Backup_LastRun", True).Replace("%value1%", "0").Replace("%value2%", "2").Replace("%value3%", "3 MB"), paused)
        Assert.Equal("True", resumed)
        Assert.Equal("1", reload)
    End Sub

    <Fact>
    Public Sub TheStatusMessagesGoFromTheFirstRunToTheProblemFilesListThenThePlanLimits()
        StoreCredentials(Seeded, "password1")
        PF.Backup_Enable = True
        Dim messages As New List(Of String), tag As String = "", rows As String() = Nothing, others As String = ""
        Dim message As Func(Of Form, String) = Function(f) WindowDriver.Find(f, "Label_W").Text
        RunBackup(
            Sub(f)
                messages.Add(message(f))
                WriteUser("ProblemFiles\Backup", "/data/big.iso", "2026/12/15 10:00|221")
                WriteUser("ProblemFiles\Backup", "/data/gone.txt", "2026/12/15 10:01|-10")
                WriteUser("ProblemFiles\Backup", "/data/a:b.txt", "2026/12/15 10:02|213")
                WriteUser("ProblemFiles\Backup", "/data/odd.txt", "no reason")
                Within(5, Function() message(f) <> messages(0))
                messages.Add(message(f))
                WriteUserElsewhere("ProblemFiles\Backup", "/data/late.bin", "2026/12/15 11:00|-20")
                Within(10, Function() message(f) <> messages(1))
                messages.Add(message(f))
                tag = WindowDriver.Find(f, "Label_W").Tag
                Dim link As LinkLabel = WindowDriver.Find(f, "Label_W")
                WindowDriver.Raise(link, "OnLinkClicked", New LinkLabelLinkClickedEventArgs(link.Links(0)))
            End Sub,
            Sub(log)
                Within(5, Function() WindowDriver.Find(log, "Button_SyncNow").Enabled)
                rows = CType(WindowDriver.Find(log, "ListView1"), ListView).Items.Cast(Of ListViewItem)().Select(Function(i) String.Join(" ", i.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(s) s.Text))).OrderBy(Function(r) r).ToArray()
                others = WindowDriver.Find(log, "Label_Error").Text
                log.Close()
            End Sub,
            Sub(f)
                WriteUser("BackupSetting", "PCOverLimit", "1")
                Within(5, Function() message(f) <> messages(2))
                messages.Add(message(f))
                Using rk As RegistryKey = Registry.CurrentUser.CreateSubKey(YoStore)
                    rk.SetValue("PC226", "1")
                End Using
                Within(5, Function() message(f) <> messages(3))
                messages.Add(message(f))
                f.Close()
            End Sub)
        Dim overLimit As String = PF.GetWording("Form_BackupSetup_Fail_2_TransparentRichTextBox_Msg1", True)
        Assert.Equal(PF.GetWording("Form_BackupSetup_Activate_TransparentRichTextBox_Msg3", True), messages(0))
        Assert.Equal(PF.GetWording("Form_status_backupfinish_someunsuccess", True).Replace("%value1%", PF.Sync_LastSyncTime).Replace("%value2%", "4") & PF.GetWording("Form_status_syncfinish_viewdetail", True), messages(1))
        Assert.Equal(PF.GetWording("Form_status_backupfinish_someunsuccess", True).Replace("%value1%", PF.Sync_LastSyncTime).Replace("%value2%", "5") & PF.GetWording("Form_status_syncfinish_viewdetail", True), messages(2))
        Assert.Equal("LOG", tag)
        Assert.Equal({"2026/12/15 10:00 big.iso /data " & PF.GetWording("File_log_reason6", True) & " " & PF.GetWording("Normal_CurrentPackage2", True),
                      "2026/12/15 10:01 gone.txt /data " & PF.GetWording("File_log_reason4", True) & " " & PF.GetWording("File_log_solution4", True),
                      "2026/12/15 11:00 late.bin /data " & PF.GetWording("File_log_reason1", True) & " " & PF.GetWording("File_log_solution1", True)}, rows)
        Assert.Equal(PF.GetWording("File_log_general_3.0", True).Replace("%value%", "2"), others)
        Assert.StartsWith(vbCrLf & vbCrLf & overLimit.Substring(0, overLimit.IndexOf("%value%")), messages(3))
        Assert.Equal(PF.GetWording("Msg_NS_Status226", True), messages(4))
        Assert.False(PF.Backup_Enable)
    End Sub

    <Fact>
    Public Sub BackedUpItemsMergeAddedFoldersAndFilesAndApplyStoresThemAndRestartsTheEngine()
        StoreCredentials(Seeded, "password1")
        Installed()
        WindowDriver.LinkExplorer()
        Dim data As String = Folder("data"), docs As String = Folder("data/docs"), synced As String = Folder("synced")
        Dim notes As String = IO.Path.Combine(Folder("other"), "notes.txt"), missing As String = IO.Path.Combine(Items, "missing"), lost As String = IO.Path.Combine(Items, "lost")
        IO.File.WriteAllText(notes, "notes")
        PF.Backup_AddRule(docs)
        PF.Backup_AddRule(missing)
        PF.Backup_AddRule(lost)
        WriteUser("Stat\" & docs, "ProcessedSize", "2048")
        WriteUser("Stat\" & docs, "TotalSize", "2048")
        PF.MySyncFolderState_MySyncFolderPath = synced
        Dim listed As New List(Of String()), seen As New List(Of String), backedUpColor As Color, applyAfter As Boolean = True, engine As New List(Of Integer)
        Dim show As Action(Of Form) = Sub(f) listed.Add(Rows(f))
        Dim addFile As Action(Of Form) = Sub(f)
                                             Dim dialog As FileDialog = WindowDriver.Hidden(f, "OpenFileDialog1")
                                             ' Runs in the dialog's own message loop, before the driver's next tick.
                                             f.BeginInvoke(New Action(Sub()
                                                                          CType(GetType(FileDialog).GetField("fileNameComboBox", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialog), ComboBox).Text = notes
                                                                          WindowDriver.Raise(GetType(FileDialog).GetField("openSaveButton", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialog), "OnClick", EventArgs.Empty)
                                                                      End Sub))
                                             WindowDriver.Click(f, "Button_AddFile")
                                         End Sub
        RunBackup(
            Sub(f)
                ShowTab(f, "TabPage_BackedUpItems")
                show(f)
                backedUpColor = Rules(f).Items.Cast(Of Lists.ListViewItem)().First(Function(i) i.SubItems(1).Text = docs).SubItems(1).NormalStyle.TextColor
                Browse(f, "Button_AddFolder", data)
            End Sub, OK,
            Sub(f)
                show(f)
                Browse(f, "Button_AddFolder", docs)
            End Sub, OK,
            Sub(f)
                show(f)
                Browse(f, "Button_AddFolder", "/")
            End Sub, OK,
            Sub(f)
                show(f)
                Browse(f, "Button_AddFolder", synced)
            End Sub, OK,
            Sub(box) seen.Add(WindowDriver.Answer(box)),
            Sub(f)
                addFile(f)
                show(f)
                ClickCell(f, missing, 4)
            End Sub,
            Sub(box) seen.Add(WindowDriver.Answer(box, "Yes")),
            Sub(f)
                show(f)
                ClickCell(f, data, 0)
                engine = Engines()
                WindowDriver.Click(f, "Button_Apply1")
                applyAfter = WindowDriver.Find(f, "Button_Apply1").Enabled
                f.Close()
            End Sub)
        Dim row As Func(Of String, String) = Function(path) path & "|" & PF.SizeStrFromLength(PF.BackupState_RuleProcessedSize(path)) & "|" & PF.SizeStrFromLength(PF.BackupState_RuleTotalSize(path))
        Dim gone As String = "( " & PF.GetWording("Msg_Path_does_not_exist", True) & " ) " & missing
        ' A missing path that stays in the list is stored again by its path, without the notice.
        Dim kept As String = "( " & PF.GetWording("Msg_Path_does_not_exist", True) & " ) " & lost & "|0 KB|0 KB"
        Assert.Equal({kept, gone & "|0 KB|0 KB", row(docs)}, listed(0))
        Assert.Equal(Color.Green, backedUpColor)
        Assert.Equal({kept, gone & "|0 KB|0 KB", row(data)}, listed(1))
        Assert.Equal(listed(1), listed(2))
        Assert.Equal(listed(1), listed(3))
        Assert.Equal({kept, gone & "|0 KB|0 KB", row(data), row(notes)}, listed(4))
        Assert.Equal({kept, row(data), row(notes)}, listed(5))
        Assert.Equal({PF.GetWording("Msg_SyncItemCanNotBackup", True), PF.GetWording("Msg_DeleteItem", True).Replace("%value%", gone)}, seen)
        Assert.Contains("explorer " & data, IO.File.ReadAllText(StartedLog))
        Assert.Equal({data, notes, lost}.OrderBy(Function(r) r), StoredRules())
        Assert.False(applyAfter)
        Assert.True(Within(10, Function() Engines().Count > 0 AndAlso Not Engines().Intersect(engine).Any()))
    End Sub

    <Fact>
    Public Sub AdvancedSettingsShowTheStoredOnesAndApplyStoresTheChanges()
        StoreCredentials(Seeded, "password1")
        PF.HideBackupOverlayIcon = False
        PF.ShowBackupPopUP_ItemFinish = True
        PF.ShowBackupPopUP_Schedule = False
        PF.ShowBackupPopUP_NoBackup = True
        PF.ShowBackupPopUP_NoBackupDays = 3 * 86400
        PF.Backup_ExcludeFileType = ".tmp||.bak|"
        Dim check As Func(Of Form, String, CheckBox) = Function(f, n) WindowDriver.Find(f, n)
        Dim names As String() = {"CheckBox_ShowOverlayIcon", "CheckBox_ShowPop_BackupFinish", "CheckBox_ShowPop_Schedule", "CheckBox_ShowPop_NotBackup"}
        Dim shown As String() = Nothing, types As New List(Of String), days As String = "", applyAfter As Boolean = True
        Dim listed As Func(Of Form, String) = Function(f) String.Join(" ", CType(WindowDriver.Find(f, "ListBox_FileType"), Lists.ListBox).Items.Cast(Of Lists.ListBoxItem)().Select(Function(i) i.Text & "=" & i.Checked))
        RunBackup(
            Sub(f)
                ShowTab(f, "TabPage_AdvSetting")
                shown = names.Select(Function(n) check(f, n).Checked.ToString()).Concat({CType(WindowDriver.Find(f, "TrackBar_ShowPop_NotBackup"), TrackBar).Value.ToString(), WindowDriver.Find(f, "Button_Apply2").Enabled.ToString()}).ToArray()
                types.Add(listed(f))
                WindowDriver.Find(f, "TextBox_FileType").Text = ".TMP "
                WindowDriver.Click(f, "Button_Add")
                types.Add(listed(f) & " [" & WindowDriver.Find(f, "TextBox_FileType").Text & "]")
                WindowDriver.Find(f, "TextBox_FileType").Text = ".log"
                WindowDriver.Click(f, "Button_Add")
                CType(WindowDriver.Find(f, "ListBox_FileType"), Lists.ListBox).Items(1).Checked = False
                types.Add(listed(f))
                check(f, "CheckBox_ShowOverlayIcon").Checked = False
                check(f, "CheckBox_ShowPop_Schedule").Checked = True
                CType(WindowDriver.Find(f, "TrackBar_ShowPop_NotBackup"), TrackBar).Value = 5
                days = check(f, "CheckBox_ShowPop_NotBackup").Text
                WindowDriver.Click(f, "Button_Apply2")
                applyAfter = WindowDriver.Find(f, "Button_Apply2").Enabled
                f.Close()
            End Sub)
        Assert.Equal({"True", "True", "False", "True", "3", "False"}, shown)
        Assert.Equal({".tmp=True .bak=True", ".tmp=True .bak=True []", ".tmp=True .bak=False .log=True"}, types)
        Assert.Equal(PF.GetWording("lb_ShowPop_NotBackup", True).Replace("%value%", "5"), days)
        Assert.False(applyAfter)
        Assert.Equal(".tmp|.log", PF.Backup_ExcludeFileType)
        Assert.True(PF.HideBackupOverlayIcon)
        Assert.True(PF.ShowBackupPopUP_Schedule)
        Assert.Equal(5L * 86400, PF.ShowBackupPopUP_NoBackupDays)
    End Sub

    <Fact>
    Public Sub TheScheduleShowsTheStoredDaysAndHoursAndApplyStoresTheStopTimeAfterTheDuration()
        StoreCredentials(Seeded, "password1")
        PF.DisableBackupAutomation = True
        PF.Schedule_BackupDay = "1,3,9"
        PF.Schedule_BackupStartTime = "22:00"
        PF.Schedule_BackupStopTime = "03:00"
        Dim daysBox As Func(Of Form, Lists.ListBox) = Function(f) WindowDriver.Find(f, "ListBox_SelectDays")
        Dim state As Func(Of Form, String) = Function(f) String.Join(",", daysBox(f).Items.Cast(Of Lists.ListBoxItem)().Select(Function(d) IIf(d.Checked, "x", "-"))) & " " & WindowDriver.Find(f, "ComboBox_From").Text & " " & WindowDriver.Find(f, "ComboBox_To").Text & " " & WindowDriver.Find(f, "Button_Apply3").Enabled
        Dim shown As New List(Of String), stored As New List(Of String)
        Dim store As Action(Of Form) = Sub(f)
                                           WindowDriver.Click(f, "Button_Apply3")
                                           stored.Add(PF.DisableBackupAutomation & " " & PF.Schedule_BackupDay & " " & PF.Schedule_BackupStartTime & " " & PF.Schedule_BackupStopTime)
                                       End Sub
        RunBackup(
            Sub(f)
                ShowTab(f, "TabPage_Schedule")
                WindowDriver.Raise(daysBox(f), "OnDoubleClick", EventArgs.Empty)
                shown.Add(state(f) & " " & CType(WindowDriver.Find(f, "RadioButton_ScheduleBackup"), RadioButton).Checked)
                daysBox(f).Items(6).Checked = True
                store(f)
                daysBox(f).Items(0).Checked = False
                daysBox(f).Items(2).Checked = False
                daysBox(f).Items(6).Checked = False
                shown.Add(state(f))
                WindowDriver.Find(f, "ComboBox_From").Text = "8"
                shown.Add(state(f))
                CType(WindowDriver.Find(f, "ComboBox_From"), ComboBox).SelectedItem = "08:00"
                CType(WindowDriver.Find(f, "ComboBox_To"), ComboBox).SelectedItem = "24"
                store(f)
                CType(WindowDriver.Find(f, "RadioButton_ContinousBackup"), RadioButton).Checked = True
                shown.Add(state(f))
                store(f)
                f.Close()
            End Sub)
        Assert.Equal({"x,-,x,-,-,-,- 22:00 05 False True", "-,-,-,-,-,-,- 22:00 05 False", "-,-,-,-,-,-,- 00:00 05 True", "-,-,-,-,-,-,- 08:00 24 True"}, shown)
        Assert.Equal({"True 1,3,7 22:00 03:00", "True 1,2,3,4,5,6,7 08:00 08:00", "False 1,2,3,4,5,6,7 08:00 08:00"}, stored)
    End Sub

    <Fact>
    Public Sub LaterRunsOpenTheSettingsOrReturnToTheWizardForAnAutomaticOrNoUser()
        Dim opened As New List(Of String)
        Dim record As Action(Of Form) = Sub(f)
                                            opened.Add(f.GetType().Name)
                                            f.Close()
                                        End Sub
        StoreCredentials(Seeded, "password1")
        RunBackup(record)
        StoreCredentials("@@auto", "password1")
        RunBackup(record)
        Service.ClearSettings()
        StoreCredentials("", "")
        RunBackup(record)
        PF.USERID = "Encrypt:x"
        RunBackup()
        Assert.Equal({"BackupSetting", "BackupWizard", "BackupWizard"}, opened)
    End Sub

    <Fact>
    Public Sub TheWizardAndTheSettingsWindowAreDraggedByTheirTitles()
        Dim wizard As List(Of Point) = Nothing, settings As List(Of Point) = Nothing
        RunBackup(Sub(f) wizard = DragByTitleAndBackground(f))
        StoreCredentials(Seeded, "password1")
        RunBackup(Sub(f) settings = DragByTitleAndBackground(f))
        Assert.Equal({New Point(200, 160), New Point(200, 160)}, wizard)
        Assert.Equal(wizard, settings)
    End Sub

End Class

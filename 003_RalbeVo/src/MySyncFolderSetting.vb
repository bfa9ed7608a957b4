' Shows a settings and status window for a synchronized folder, with a status tab, an
' advanced-settings tab and a folder-path tab. The status tab is refreshed about once a second
' from PF's MySyncFolderState_ and Sync_ values. The check boxes are written back only when Apply
' is pressed, and the path tab changes the folder and restarts the backup service. LoadTabState
' creates ReloadSataeTimer on its first call; each tick stops the timer and calls LoadTabState,
' which starts it again only while the status tab is selected. PF must be assigned before the form
' loads, since Load reads through it unchecked.
Imports System.IO

Imports obsaZaDLL

Public Class MySyncFolderSetting
    Public PF As PublicFunction
    Public SAPI As ServerAPI
    ''' <summary>
    ''' Created lazily by LoadTabState and never replaced, so the same instance drives every refresh
    ''' until the form closes.
    ''' </summary>
    Dim WithEvents ReloadSataeTimer As Timer
    Dim WithEvents AccountInfoTimer As Timer
    ''' <summary>
    ''' True only while LoadTabAdvSetting copies stored values into the check boxes, so unchecking
    ''' auto sync during that copy does not raise the confirmation box.
    ''' </summary>
    Dim loadingSetting As Boolean = False

    Public Sub New()
        InitializeComponent()
        ' Both the form and the title picture start a drag from the same handler, so either
        ' surface can be used to move the window.
        AddHandler Me.MouseDown, AddressOf Form2_MouseDown
        AddHandler PictureBox_Title.MouseDown, AddressOf PictureBox_Title_MouseDown
    End Sub

    Private Sub GalviZo_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LoadFormWording()
        ' Selecting the status tab first means the first LoadTabState call sees index 0 and starts
        ' the refresh timer.
        TabControl_MySyncFolder.SelectedPage = TabPage_Status
        LoadTabState()

        ' Brings the desktop and Links shortcuts in line with the stored setting each time the
        ' window opens, not only when Apply is pressed.
        If PF.CreateMySyncFolderShortcut = True Then
            createMySyncFolderSC()
        Else
            DeleteMySyncFolderSC()

        End If


        ' Setting TopMost on and then off raises the window above others without leaving it pinned
        ' on top.
        Me.TopMost = True
        Me.TopMost = False

        PF.ChangeFormLabelFontToSystemFort(Me)
        ' After the shared font change, the three tab titles keep their own size and style but
        ' take the default font family.
        Dim cFont As New System.Drawing.Font(Me.DefaultFont.FontFamily.Name, Label_TabState_Title.Font.SizeInPoints, Label_TabState_Title.Font.Style)
        Label_TabState_Title.Font = cFont
        Label_TabMySyncFolderPath_Title.Font = cFont
        Label_TabAdvSetting_Title.Font = cFont
    End Sub
    Private Sub LoadFormWording()

        Text = AP_Name
        ' Left blank here; AccountInfoTimer_Tick fills it once both the used and free sizes are
        ' known.
        Label_Form_Info.Text = ""
        Button_BuyNow.Text = PF.GetWording("Button_BuyNow", True)
        Button_BuyNow.Visible = False
        'Tab 1 status
        TabPage_Status.ToolTip = PF.GetWording("TabPage_Status", True)
        Label_TabState_Title.Text = PF.GetWording("TabPage_Status", True)

        Label_NowSync_PV.Text = "0%"
        Label_SyncNowFileNameL.Text = ""
        Label_SyncNowFileName.Text = ""

        ListView_LastSyncFile.Columns.Item(0).HeaderText = PF.GetWording("MySync_LastSyncFile_Col1", True)
        ListView_LastSyncFile.Columns.Item(1).HeaderText = PF.GetWording("MySync_LastSyncFile_Col2", True)
        ListView_LastSyncFile.Columns.Item(2).HeaderText = PF.GetWording("MySync_LastSyncFile_Col3", True)

        'Tab 2 advance setting
        TabPage_AdvSetting.ToolTip = PF.GetWording("TabPage_AdvSetting", True)
        Label_TabAdvSetting_Title.Text = PF.GetWording("TabPage_AdvSetting", True)
        CheckBox_AutoSync.Text = PF.GetWording("MySync_AutoSync", True) 'Sync folder automatically (Recommended)
        CheckBox_ShowOverlayIcon.Text = PF.GetWording("lb_ShowOverlayIcon", True) ' Show colored status dots on my files and folders
        CheckBox_ShowPop.Text = PF.GetWording("MySync_ShowPopup", True) ' Show pop up notification every time when items been synced
        CheckBox_CreateShortcut.Text = PF.GetWording("MySync_CreateShortcut", True) ' Create shortcut on my Desktop


        Button_Apply1.Text = PF.GetWording("Button_Apply", True)

        'Tab 3 directroy
        TabPage_MySyncFolderPath.ToolTip = PF.GetWording("TabPage_MySyncFolderPath", True)
        Label_TabMySyncFolderPath_Title.Text = PF.GetWording("TabPage_MySyncFolderPath", True)
        ' With no stored path, the box shows a default path built from the system disk and the
        ' user ID, the same way createMySyncFolderSC builds it.
        Dim tMySyncFolderPath As String = PF.MySyncFolderState_MySyncFolderPath
        If tMySyncFolderPath.Trim <> "" Then
            TextBox_MySyncFolderPath.Text = tMySyncFolderPath
        Else
            Dim tempPF As String = ""
            Dim tempUser As String = PF.USERID
            ' A user ID of the form "Encrypt:<data>" is decrypted twice with
            ' CRijndael.StringDecrypt, the inner call keyed by PF.GetPC_ID; if decryption throws,
            ' the raw ID is used in the path.
            If tempUser.Split(":").GetValue(0) = "Encrypt" Then
                Dim tCRijndael As New CRijndael
                Try
                    tempUser = tCRijndael.StringDecrypt(tCRijndael.StringDecrypt(tempUser.Split(":").GetValue(1), PF.GetPC_ID), "")
                Catch ex As Exception

                End Try
                tCRijndael = Nothing
            End If

            ' GetFullPath normalizes the joined path, so the box shows an absolute path ending in
            ' a separator.
            tempPF = IO.Path.GetFullPath(PF.GetSystemDefaultDisk() & "BRIVERIA WebStorage\" & tempUser & "\MySyncFolder\")
            TextBox_MySyncFolderPath.Text = tempPF
        End If

        Label_SetMySyncFolderPath.Text = PF.GetWording("MySync_SetMySyncFolderPath", True)
        Button_Browse.Text = PF.GetWording("Button_Browse", True)
        Label_Note.Text = PF.GetWording("MySync_Note", True)
        Label_SetMySyncFolderW.Text = PF.GetWording("MySync_ChangeMySyncPathW", True)
        Button_Apply2.Text = PF.GetWording("Button_Apply", True)
    End Sub
    Private Sub TabControl_Backup_SelectedPageChanged(ByVal sender As Object, ByVal e As LidorSystems.IntegralUI.ObjectEventArgs) Handles TabControl_MySyncFolder.SelectedPageChanged
        ' Both branches read through PF, so a page change before PF is assigned does nothing.
        If PF Is Nothing Then Exit Sub
        If TabControl_MySyncFolder.SelectedPage.Index = 0 Then
            ' The status page is hidden while its labels and list are rebuilt, then shown again.
            TabPage_Status.Hide()
            LoadTabState()
            TabPage_Status.Show()
        ElseIf TabControl_MySyncFolder.SelectedPage.Index = 1 Then
            ' Leaving the status tab stops the per-second refresh; returning to it calls
            ' LoadTabState, which starts the timer again.
            If ReloadSataeTimer IsNot Nothing Then ReloadSataeTimer.Stop()
            LoadTabAdvSetting()
        End If
    End Sub

    Private Sub ReloadSataeTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ReloadSataeTimer.Tick
        ' Stopped before the refresh so a slow LoadTabState cannot overlap the next tick;
        ' LoadTabState decides whether to restart it.
        ReloadSataeTimer.Stop()
        LoadTabState()
    End Sub
    Private Sub PictureBox_SyncNow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox_SyncNow.Click
        ' Raises the reload flag and shows a waiting label; the next timer refresh overwrites the
        ' label with the real sync state.
        PF.Backup_DBNeedReload = True
        ProgressBar_NowSync.Value = 0
        Label_SyncNowFileNameL.Text = PF.GetWording("MySync_NowSyncingAction_Waiting", True)
    End Sub

    Private Sub PictureBox_SyncNow_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_SyncNow.MouseDown
        PictureBox_SyncNow.Image = My.Resources.ButtonSyncNow_down
    End Sub

    Private Sub PictureBox_SyncNow_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBox_SyncNow.MouseLeave
        PictureBox_SyncNow.Image = My.Resources.ButtonSyncNow
    End Sub

    Private Sub PictureBox_SyncNow_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_SyncNow.MouseUp
        PictureBox_SyncNow.Image = My.Resources.ButtonSyncNow
    End Sub
    ''' <summary>
    ''' Fills the status tab from PF's MySyncFolderState_ values and the problem-file registry key,
    ''' and at the end restarts the refresh timer if the status tab is showing.
    ''' </summary>
    Private Sub LoadTabState()
        If ReloadSataeTimer Is Nothing Then
            ReloadSataeTimer = New Timer()
            ReloadSataeTimer.Interval = 1000
            ReloadSataeTimer.Enabled = True

        End If

        Try
            Dim tV2 As Long = 0

            Label_SyncNowFileName.Text = PF.GetNameFromPath(PF.MySyncFolderState_OnProcessingMySyncFolderFile)
            tV2 = 0
            tV2 = PF.MySyncFolderState_OnProcessingMySyncFolderFileSize
            ' No file name being processed is shown as a finished sync, at 100 %.
            If Label_SyncNowFileName.Text.Trim = "" Then
                ProgressBar_NowSync.Value = 100
                Label_NowSync_PV.Text = "100 %"
                Label_SyncNowFileNameL.Text = ""
            Else


                Try
                    If tV2 > 0 Then
                        Try
                            ' The division gives a Double that is rounded into the Long, e.g. 512
                            ' of 2048 bytes gives 25, and 1 of 3 gives 33.33, which becomes 33.
                            tV2 = (PF.MySyncFolderState_OnProcessingMySyncFolderFileProcessedSize * 100) / tV2
                        Catch ex As Exception
                            tV2 = 0

                        End Try
                        Try
                            Label_NowSync_PV.Text = tV2 & " %"
                            ' A value outside the progress bar's range makes this assignment
                            ' throw, which the surrounding Try swallows, leaving the bar
                            ' unchanged.
                            ProgressBar_NowSync.Value = tV2
                        Catch ex As Exception

                        End Try
                        Try
                            ' Only the exact lowercase words "download" and "upload" produce an
                            ' action label; any other value blanks it.
                            Select Case PF.MySyncFolderState_OnProcessingMySyncFolderFile_isUpload
                                Case "" : Label_SyncNowFileNameL.Text = ""
                                Case "download" : Label_SyncNowFileNameL.Text = PF.GetWording("MySync_NowSyncingAction_Download", True)
                                Case "upload" : Label_SyncNowFileNameL.Text = PF.GetWording("MySync_NowSyncingAction_Upload", True)
                                Case Else : Label_SyncNowFileNameL.Text = ""
                            End Select

                        Catch ex As Exception

                        End Try

                    End If

                Catch ex As Exception
                    Label_NowSync_PV.Text = "0 %"
                End Try
            End If
            ListView_LastSyncFile.Items.Clear()
            ' Each entry is three or more fields joined by "|"; the third field is shown
            ' Base64-decoded as UTF-8 text, or as raw text if it is not valid Base64.
            Dim tRecentSyncFilesList() As String = PF.MySyncFolderState_RecentSyncFiles
            ' Shows at most five entries; a shorter array throws on the missing index, and the
            ' per-entry Try skips it.
            For i As Integer = 0 To 4
                Try
                    Dim tRecentSyncFiles() As String = tRecentSyncFilesList(i).Split("|")
                    If tRecentSyncFiles.Length >= 3 Then
                        Dim tItem As New LidorSystems.IntegralUI.Lists.ListViewItem
                        Dim tSubItem1 As New LidorSystems.IntegralUI.Lists.ListViewSubItem

                        tSubItem1.Text = tRecentSyncFiles(0)
                        tItem.SubItems.Add(tSubItem1)
                        Dim tSubItem2 As New LidorSystems.IntegralUI.Lists.ListViewSubItem
                        tSubItem2.Text = tRecentSyncFiles(1)
                        tItem.SubItems.Add(tSubItem2)
                        Dim tSubItem3 As New LidorSystems.IntegralUI.Lists.ListViewSubItem
                        Try
                            tSubItem3.Text = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(tRecentSyncFiles(2)))
                        Catch ex As Exception
                            tSubItem3.Text = tRecentSyncFiles(2)
                        End Try
                        tItem.SubItems.Add(tSubItem3)
                        ListView_LastSyncFile.Items.Add(tItem)
                    End If
                Catch ex As Exception

                End Try
            Next

        Catch ex As Exception

        End Try

        Try
            ' Problem files are read only when both the scan and the event status are Complete, so
            ' the link keeps its last state while a sync runs.
            If PF.Sync_SyncScanStatus = PublicFunction.OnSyncScanStatus.ENUM_Sync_Statue.Complete And PF.Sync_SyncEventStatus = PublicFunction.OnSyncScanStatus.ENUM_Sync_Statue.Complete Then
                Dim tProblemFilesKey As Microsoft.Win32.RegistryKey = PF.OpenCurrentUserReg("SOFTWARE\OBSAZA\OmniStore\YoStore\" & PF.GetUID & "\ProblemFiles\Sync", False)
                If tProblemFilesKey IsNot Nothing Then
                    If tProblemFilesKey.ValueCount > 0 Then
                        Dim tSysErrorRecord As Long = 0
                        Dim tNonSysErrorRecord As Long = 0
                        Try
                            Dim tvs As String() = tProblemFilesKey.GetValueNames
                            Dim tValue1 As String = ""
                            If tvs IsNot Nothing Then
                                ' Each value name is a file path and each value is "text|code";
                                ' the first field becomes the item text and the trimmed second
                                ' field is the error code.
                                For Each tValue1 In tvs
                                    Try
                                        Dim tLVi As New ListViewItem
                                        Dim tErrorCode As String = ""
                                        Try
                                            tErrorCode = CStr(tProblemFilesKey.GetValue(tValue1)).Split("|").GetValue(1)
                                            tErrorCode = tErrorCode.Trim

                                        Catch ex As Exception

                                        End Try
                                        tLVi.Text = CStr(tProblemFilesKey.GetValue(tValue1)).Split("|").GetValue(0)
                                        tLVi.SubItems.Add(PF.GetNameFromPath(tValue1))
                                        If PF.GetParentPathFromPath(tValue1) = "" Then tLVi.SubItems.Add(tValue1) Else tLVi.SubItems.Add(PF.GetParentPathFromPath(tValue1))
                                        ' The codes -20, -10 and 221 are counted apart from all
                                        ' other codes, and that split decides which link text is
                                        ' shown below.
                                        If tErrorCode = "-20" Then tSysErrorRecord += 1 : GoTo _Nextone
                                        If tErrorCode = "-10" Then tSysErrorRecord += 1 : GoTo _Nextone
                                        If tErrorCode = "221" Then tSysErrorRecord += 1 : GoTo _Nextone
                                        tNonSysErrorRecord += 1
                                    Catch ex As Exception

                                    End Try
_Nextone:
                                    ' Once more than 15 records have been counted, DoEvents runs
                                    ' after each one so the window keeps handling input during
                                    ' long lists.
                                    If tSysErrorRecord + tNonSysErrorRecord > 15 Then
                                        System.Windows.Forms.Application.DoEvents()
                                    End If
                                Next
                            End If

                        Catch ex As Exception

                        End Try
                        LinkLabel_ProblemFiles.Links.Clear()
                        Dim tLinkText As String = ""
                        Dim tLinkStart As Integer = 0
                        If tSysErrorRecord > 0 Then
                            ' The count shown here is the key's total value count, not just the
                            ' separated codes, and the view-detail wording is appended after it.
                            tLinkText = PF.GetWording("File_log_general_sync", True).Replace("%value%", tProblemFilesKey.ValueCount)
                            tLinkStart = tLinkText.Length
                            tLinkText += PF.GetWording("Form_status_syncfinish_viewdetail", True)
                            LinkLabel_ProblemFiles.Text = tLinkText
                            ' The link covers only the appended wording, e.g. a 20-character count
                            ' text plus an 8-character suffix gives Links.Add(20, 8).
                            LinkLabel_ProblemFiles.Links.Add(tLinkStart, tLinkText.Length - tLinkStart)
                            LinkLabel_ProblemFiles.Visible = True
                        ElseIf tNonSysErrorRecord > 0 Then
                            LinkLabel_ProblemFiles.Text = PF.GetWording("File_log_general_sync", True).Replace("%value%", tNonSysErrorRecord)
                            LinkLabel_ProblemFiles.Visible = True
                        Else
                            LinkLabel_ProblemFiles.Text = ""
                        End If


                        LinkLabel_ProblemFiles.Visible = True

                    Else
                        LinkLabel_ProblemFiles.Visible = False
                    End If
                    ' Closed on every path that opened it, including an empty key.
                    tProblemFilesKey.Close()
                Else
                    LinkLabel_ProblemFiles.Visible = False
                End If

            End If

        Catch ex As Exception

        End Try


        ' The timer was stopped by its tick handler, so restarting it here makes the state refresh
        ' about once per second while the status tab is selected.
        If TabControl_MySyncFolder.SelectedPage Is Nothing OrElse TabControl_MySyncFolder.SelectedPage.Index = 0 Then
            ReloadSataeTimer.Start()
        End If
    End Sub


    Private Sub LinkLabel_ProblemFiles_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel_ProblemFiles.LinkClicked
        ' The log dialog gets the same PF and a flag set when SAPI's lowercased package display
        ' text contains the matched phrase; SAPI must be assigned before this link is clicked.
        Dim tForm As New LogForm
        tForm.PF = PF
        If SAPI.Package_display.ToLower.IndexOf("gold plus") >= 0 Then
            tForm.PackageIsGoldPlus = True
        Else
            tForm.PackageIsGoldPlus = False

        End If
        If tForm.ShowDialog = Windows.Forms.DialogResult.Yes Then
        End If

    End Sub

    Private Sub CheckBox_AutoSync_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles CheckBox_AutoSync.CheckedChanged
        If CheckBox_AutoSync.Checked Then
            Button_Apply1.Enabled = True
        Else
            ' Unchecking asks for confirmation unless settings are being loaded; answering No
            ' checks the box again, and that re-raises this handler, which then enables Apply.
            If loadingSetting Then Exit Sub
            If MsgBox(PF.GetWording("MySync_DisableAutoSyncW", True), MsgBoxStyle.YesNo, PF.GetWording("BrivetixStorageNewName", True)) = MsgBoxResult.Yes Then
                Button_Apply1.Enabled = True
            Else
                CheckBox_AutoSync.Checked = True
            End If

        End If

    End Sub

    Private Sub CheckBox_ShowOverlayIcon_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles CheckBox_ShowOverlayIcon.CheckedChanged
        Button_Apply1.Enabled = True
    End Sub

    Private Sub CheckBox_ShowPop_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles CheckBox_ShowPop.CheckedChanged
        Button_Apply1.Enabled = True

    End Sub

    Private Sub CheckBox_CreateShortcut_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles CheckBox_CreateShortcut.CheckedChanged
        Button_Apply1.Enabled = True

    End Sub

    ''' <summary>
    ''' Each setting is written in its own Try so a failure in one does not stop the rest; Apply is
    ''' disabled afterwards until a check box changes again.
    ''' </summary>
    Private Sub Button_Apply1_Click(sender As System.Object, e As System.EventArgs) Handles Button_Apply1.Click
        Try
            ' The check boxes show positive wording, so auto sync and overlay icons are stored
            ' inverted as the Disable and Hide flags.
            PF.DisableSyncAutomation = Not CheckBox_AutoSync.Checked
        Catch ex As Exception

        End Try
        Try
            PF.ShowMySyncFolderPopUP = CheckBox_ShowPop.Checked
        Catch ex As Exception

        End Try
        Try
            ' The shortcut is created or deleted right away, using the value just stored rather
            ' than the check box.
            PF.CreateMySyncFolderShortcut = CheckBox_CreateShortcut.Checked
            If PF.CreateMySyncFolderShortcut = True Then
                createMySyncFolderSC()
            Else
                DeleteMySyncFolderSC()
            End If
        Catch ex As Exception

        End Try
        Try
            PF.HideSyncOverlayIcon = Not CheckBox_ShowOverlayIcon.Checked
        Catch ex As Exception

        End Try
        Button_Apply1.Enabled = False

    End Sub
    Private Sub LoadTabAdvSetting()
        ' Raised around the copy so the CheckedChanged handlers can tell a load from a user click.
        loadingSetting = True
        Try
            CheckBox_AutoSync.Checked = Not PF.DisableSyncAutomation
            CheckBox_ShowPop.Checked = PF.ShowMySyncFolderPopUP
            CheckBox_CreateShortcut.Checked = PF.CreateMySyncFolderShortcut
            CheckBox_ShowOverlayIcon.Checked = Not PF.HideSyncOverlayIcon

        Catch ex As Exception

        End Try
        loadingSetting = False
    End Sub
    Private Sub Button_Browse_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button_Browse.Click
        Dim tPath As String = ""
        If FolderBrowserDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            tPath = FolderBrowserDialog1.SelectedPath
        End If
        ' A cancelled dialog leaves no existing directory to check, so the text box keeps its old
        ' value.
        If Not IO.Directory.Exists(tPath) Then Exit Sub
        ' Rejects drive roots, e.g. "C:\" has length 3.
        If tPath.Length <= 3 Then Exit Sub
        ' A folder matched by Backup_IsInRule is refused with a message and the text box is left
        ' unchanged.
        If PF.Backup_IsInRule(tPath, False) = True Then
            MsgBox(PF.GetWording("Form_backup_notsync", True), MsgBoxStyle.OkOnly, PF.PRODUCT_NAME & " " & AP_Name)
            Exit Sub
        End If
        TextBox_MySyncFolderPath.Text = tPath

    End Sub

    Private Sub Button_Apply2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Apply2.Click
        ' The path cannot be changed while the scan status is OnSyncScan_As_OnLog; the user is
        ' told and nothing else happens.
        If PF.Sync_SyncScanStatus = PublicFunction.OnSyncScanStatus.ENUM_Sync_Statue.OnSyncScan_As_OnLog Then
            MsgBox(PF.GetWording("MySync_ChangeMySyncButSyncing", True), MsgBoxStyle.OkOnly, PF.PRODUCT_NAME & " " & AP_Name)
            Exit Sub
        End If
        ' Paths are compared case-insensitively in the current culture, so changing only letter
        ' case counts as no change.
        If PF.MySyncFolderState_MySyncFolderPath.ToLower(System.Globalization.CultureInfo.CurrentCulture) = TextBox_MySyncFolderPath.Text.ToLower(System.Globalization.CultureInfo.CurrentCulture) Then
        ElseIf PF.Sync_SyncScanStatus = PublicFunction.OnSyncScanStatus.ENUM_Sync_Statue.OnSyncScan_As_OnLog Then
            MsgBox(PF.GetWording("MySync_ChangeMySyncButSyncing", True), MsgBoxStyle.OkOnly, PF.PRODUCT_NAME & " " & AP_Name)
            TextBox_MySyncFolderPath.Text = PF.MySyncFolderState_MySyncFolderPath
        Else
            ' A new path is stored, the running service is stopped, the aws folder on the system
            ' disk is removed with its contents, and the service is started again.
            PF.MySyncFolderState_MySyncFolderPath = TextBox_MySyncFolderPath.Text
            PF.KillRunningAWSservice()
            Try
                IO.Directory.Delete(PF.GetSystemDefaultDisk() & "aws", True)
            Catch ex As Exception

            End Try
            PF.RunBackupService(True)
            PF.Backup_DBNeedReload = True

        End If
        ' Whether or not the path changed, the backup service is started and the database reload
        ' flag is set.
        PF.RunBackupService(True)

        PF.Backup_DBNeedReload = True

    End Sub
    Private Sub LoadTabMySyncFolderPath()
        TextBox_MySyncFolderPath.Text = PF.MySyncFolderState_MySyncFolderPath

    End Sub
    ''' <summary>
    ''' Each shortcut is deleted in its own Try, so a failure on the desktop one still lets the
    ''' Links one be removed.
    ''' </summary>
    Private Sub DeleteMySyncFolderSC()
        Try
            File.Delete(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory) & "\MySyncFolder.lnk")
        Catch ex As Exception

        End Try
        Try
            File.Delete(IO.Path.GetDirectoryName(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)) & "\Links\MySyncFolder.lnk")
        Catch ex As Exception

        End Try
    End Sub
    Private Sub createMySyncFolderSC()
        Dim MySyncFolderPath As String = ""
        Try
            MySyncFolderPath = PF.MySyncFolderState_MySyncFolderPath
            ' An existing stored folder is used as the target; otherwise the default path from the
            ' user ID is built and created.
            If IO.Directory.Exists(MySyncFolderPath) Then
            Else
                Dim tempUser As String = PF.USERID
                If tempUser.Split(":").GetValue(0) = "Encrypt" Then
                    Dim tCRijndael As New CRijndael
                    Try
                        tempUser = tCRijndael.StringDecrypt(tCRijndael.StringDecrypt(tempUser.Split(":").GetValue(1), PF.GetPC_ID), "")
                    Catch ex As Exception

                    End Try
                    tCRijndael = Nothing
                End If

                MySyncFolderPath = IO.Path.GetFullPath(PF.GetSystemDefaultDisk() & "BRIVERIA WebStorage\" & tempUser & "\MySyncFolder\")
                Try
                    ' A blank user name skips creating the folder, but the shortcuts are still
                    ' attempted with the built path.
                    If tempUser.Trim = "" Then Exit Try
                    IO.Directory.CreateDirectory(MySyncFolderPath)
                Catch ex As Exception

                End Try

            End If
            Try
                ' The shortcut opens in the folder's parent directory and uses the SyncFolderBlue
                ' icon under PF.WorkFolder.
                PF.CreateShortCut("MySyncFolder", Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), MySyncFolderPath, PF.GetParentPathFromPath(MySyncFolderPath), PF.WorkFolder + "ICON\SyncFolderBlue.ico", 0)
            Catch ex As Exception

            End Try
            ' On Windows Vista and later, a second shortcut goes to the Links folder beside
            ' Documents, the folder the engine copies its shortcut into.
            If Environment.OSVersion.Version.Major >= 6 Then
                Try
                    PF.CreateShortCut("MySyncFolder", IO.Path.GetDirectoryName(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)) & "\Links", MySyncFolderPath, PF.GetParentPathFromPath(MySyncFolderPath), PF.WorkFolder + "ICON\SyncFolderBlue.ico", 0)
                Catch ex As Exception

                End Try
            End If

        Catch ex As Exception

        End Try

    End Sub
    Private m_o As Point

    Private Sub Form2_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' The offset from the cursor to the window's corner, kept while the window is dragged.
        m_o = New Point(Me.Location.X - MousePosition.X, Me.Location.Y - MousePosition.Y)
    End Sub

    ''' <summary>
    ''' Forwards to the form handler so a press on the title picture records the same drag offset.
    ''' </summary>
    Private Sub PictureBox_Title_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Form2_MouseDown(sender, e)
    End Sub

    ''' <summary>
    ''' Adding the stored offset to the cursor keeps the grab point fixed, e.g. form (100,50) and
    ''' cursor (130,60) give offset (-30,-10), so cursor (200,100) moves the form to (170,90).
    ''' </summary>
    Private Sub Form2_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        Try
            If e.Button = Windows.Forms.MouseButtons.Left Then
                Dim pos As Point = MousePosition
                pos.Offset(m_o.X, m_o.Y)
                Me.Location = pos
            End If
        Catch ex As Exception

        End Try

    End Sub
    Private Sub PictureBox_Title_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_Title.MouseMove
        Try
            If e.Button = Windows.Forms.MouseButtons.Left Then
                Dim pos As Point = MousePosition
                pos.Offset(m_o.X, m_o.Y)
                Me.Location = pos
            End If
        Catch ex As Exception

        End Try

    End Sub
    Private Sub _FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            Me.Dispose()
        Catch ex As Exception

        End Try

    End Sub

    Private Sub MySyncFolderSetting_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            ' Both timers are stopped before the window goes away so no tick runs against a
            ' closing form.
            If AccountInfoTimer IsNot Nothing Then AccountInfoTimer.Stop()
            If ReloadSataeTimer IsNot Nothing Then ReloadSataeTimer.Stop()
        Catch ex As Exception

        End Try
    End Sub
    Private Sub PictureBox_Close_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim tPicturebox As PictureBox
        Dim tPath As String = ""
        Dim i_red As Image


        tPicturebox = Nothing
        Try
            If File.Exists(tPath) Then i_red = Image.FromFile(tPath)

            If AccountInfoTimer IsNot Nothing Then AccountInfoTimer.Stop()
            If ReloadSataeTimer IsNot Nothing Then ReloadSataeTimer.Stop()
        Catch ex As Exception

        End Try
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub PictureBox_Close_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim tPicturebox As PictureBox
        Dim tPath As String = ""
        Dim i_red As Image

        tPicturebox = Nothing
        If File.Exists(tPath) Then i_red = Image.FromFile(tPath)
    End Sub


    Private Sub AccountInfoTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AccountInfoTimer.Tick
        ' The timer is stopped on entry, so a new tick only happens when a failed call or a missing
        ' connection restarts it below.
        AccountInfoTimer.Stop()
        ' A missing SAPI is fetched from ServerAPI.GetServerAPI with PF before any server call.
        If SAPI Is Nothing Then SAPI = ServerAPI.GetServerAPI(PF, "")
        ' Each failed info call, token request or missing connection restarts the timer, so this
        ' handler retries on the next tick until it succeeds.
        If SAPI.IsConnected = True Then
            If SAPI.API_GetInfo() = True Then

            Else
                AccountInfoTimer.Start()
            End If
        ElseIf PF.IsConnectionToWWW = True Then
            If SAPI.API_RequestToken_New("", True) Then
                If SAPI.API_GetInfo() = True Then

                Else
                    AccountInfoTimer.Start()
                End If
            Else
                AccountInfoTimer.Start()

            End If
        Else
            AccountInfoTimer.Start()
        End If
        ' Both sizes start at -1, meaning not yet known; the status text is written only when both
        ' have been found.
        Dim tFreeSpaceSize As Long = -1, tTotalUesSize As Long = -1
        If SAPI.IsConnected Then
            ' userPInfo is read as "key:value" pairs separated by ";"; the loop stops at
            ' "freecapacity", and a value that cannot be converted sets free space to 0.
            Dim tvs() As String = SAPI.userPInfo.Split(";")
            Try
                For i As Integer = 0 To tvs.Length - 1
                    Dim tKey As String = ""
                    tKey = tvs(i).Split(":").GetValue(0)
                    Try
                        Select Case tKey
                            Case "freecapacity" : Try : tFreeSpaceSize = tvs(i).Split(":").GetValue(1) : Catch ex As Exception : tFreeSpaceSize = 0 : End Try : Exit For
                        End Select

                    Catch ex As Exception

                    End Try

                Next
            Catch ex As Exception

            End Try
            Dim tServerFolder_ContainSyncFolder As String = ""
            Try
                ' Looks up the MySyncFolder folder under PF.FolderID_SyncFolder to get its ID, and
                ' only sums its size when that ID was found.
                If tServerFolder_ContainSyncFolder = "" Then tServerFolder_ContainSyncFolder = SAPI.API_Propfind(PF.FolderID_SyncFolder, "MySyncFolder", ServerAPI.FItemType.Folder).FID
            Catch ex As Exception

            End Try
            Dim r2 As New ServerAPI.SumFolderSizeReturn
            Try
                If tServerFolder_ContainSyncFolder <> "" Then r2 = SAPI.API_SumFolderSize(tServerFolder_ContainSyncFolder)
            Catch ex As Exception

            End Try

            ' Only a status of "0" takes the summed size as the used total.
            If r2.status = "0" Then
                tTotalUesSize = r2.size
            End If
        End If
        If tFreeSpaceSize >= 0 And tTotalUesSize >= 0 Then
            ' Free capacity is scaled by 1024 * 1024 before formatting, while the used size is
            ' passed as it is.
            Label_Form_Info.Text = PF.GetWording("MySyncFolder_Status", True).Replace("%value1%", PF.SizeStrFromLength(tTotalUesSize)).Replace("%value2%", PF.SizeStrFromLength(tFreeSpaceSize * 1024 * 1024))
        End If
        ' The threshold is 11 * 1024 = 11264 in the unit of freecapacity; a free size still at -1
        ' from a failed read is below it, so the buy button is also shown then.
        If tFreeSpaceSize < (11 * 1024) Then
            Button_BuyNow.Visible = True
        Else
            Button_BuyNow.Visible = False

        End If

    End Sub

    Private Sub Button_BuyNow_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button_BuyNow.Click
        Try
            System.Diagnostics.Process.Start(PF.GetWording("URL_Upgrade", True))
        Catch ex As Exception

        End Try

    End Sub

    Private Sub ListView_LastSyncFile_ColumnResized(ByVal sender As Object, ByVal e As LidorSystems.IntegralUI.ObjectEventArgs) Handles ListView_LastSyncFile.ColumnResized
        Try
            ' The third column takes the remaining width, e.g. width 500 with columns 246 and 105
            ' gives 500 - 246 - 105 - 6 = 143.
            If ListView_LastSyncFile.Width > ListView_LastSyncFile.Columns.Item(0).Width + ListView_LastSyncFile.Columns.Item(1).Width + 6 Then
                ListView_LastSyncFile.Columns.Item(2).Width = ListView_LastSyncFile.Width - ListView_LastSyncFile.Columns.Item(0).Width - ListView_LastSyncFile.Columns.Item(1).Width - 6
            Else
                Try
                    ' When the first two columns leave no room, they are reset to 246 and 105
                    ' before the third column is sized from what is left.
                    ListView_LastSyncFile.Columns.Item(0).Width = 246
                Catch ex As Exception

                End Try

                Try
                    ListView_LastSyncFile.Columns.Item(1).Width = 105
                Catch ex As Exception

                End Try

                ListView_LastSyncFile.Columns.Item(2).Width = ListView_LastSyncFile.Width - ListView_LastSyncFile.Columns.Item(0).Width - ListView_LastSyncFile.Columns.Item(1).Width - 6

            End If

        Catch ex As Exception

        End Try
        Try
            ' Every resize sets a fourth column to zero width; the Try covers a list with fewer
            ' columns.
            ListView_LastSyncFile.Columns.Item(3).Width = 0
        Catch ex As Exception

        End Try
    End Sub
End Class

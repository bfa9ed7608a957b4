' Fills the captions of all four tabs of this form from the wording table, and refreshes the
' status tab about once a second through a timer that LoadTabState creates and restarts. Changing
' tabs either reloads the status view or stops that timer before loading another tab. LoadTabState
' works out overall and per-file progress and an estimated-time or last-run message. It also sets
' one message in Label_W, picked by a priority chain. When that message is tagged LOG, clicking
' its link opens the log dialog; any other tag makes the click open the upgrade page.
Imports LidorSystems.IntegralUI

#Region " Imports "
Imports LidorSystems.IntegralUI.Lists
#End Region

Partial Public Class BackupSetting
    Inherits System.Windows.Forms.Form

#Region " Private Sub/Function "

    ' ----------------------------------------------------------------------
    ' <Purpose>
    '   Sub handles what to while label (identify link) for "Sync Log" is clicked.
    ' </Purpose>
    ' <Usage>
    '   Call Me.Label_W_LinkClicked()
    ' </Usage>
    ' ----------------------------------------------------------------------
    Private Sub Label_W_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles Label_W.LinkClicked
        ' The Tag is set by LoadTabState: "LOG" only when problem files were counted and a link
        ' was added to the label; every other branch leaves a Tag that routes the click to the
        ' upgrade page.
        If Label_W.Tag = "LOG" Then
            Dim NewLogForm As New LogForm
            NewLogForm.PF = Me.PF
            ' The dialog's package flag is true when the lowercased package display text contains
            ' "gold plus" anywhere, so differences in case do not matter.
            If SAPI.Package_display.ToLower.IndexOf("gold plus") >= 0 Then
                NewLogForm.PackageIsGoldPlus = True
            Else
                NewLogForm.PackageIsGoldPlus = False
            End If
            ' The dialog's result is not used; ShowDialog only blocks this form until the log
            ' window closes.
            If NewLogForm.ShowDialog() = Windows.Forms.DialogResult.Yes Then
            End If
        Else
            ' Opening the URL can fail, for example when no handler is registered, and any such
            ' exception is swallowed, so the click then does nothing.
            Try
                ' The target is the upgrade URL wording with the URL-encoded authentication string
                ' appended directly after it, so the wording must end where that string should
                ' begin.
                System.Diagnostics.Process.Start(Me.PF.GetWording("URL_Upgrade2", True) & Me.PF.GetWebAuthenStringUrlEncode)
                Exit Sub
            Catch ex As Exception

            End Try
        End If
    End Sub


    Private Sub LinkLabel_GoToBackupData_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel_GoToBackupData.LinkClicked
        ' Shows one OK-only message box built from two wording entries, one for the body and one
        ' for the caption.
        MsgBox(Me.PF.GetWording("Form_bacckup_getbackeddata", True), MsgBoxStyle.OkOnly, Me.PF.GetWording("Where_to_access_backeddata", True))
    End Sub

    ' ----------------------------------------------------------------------
    ' <Purpose>
    '   Sub load the multi language term.
    ' </Purpose>
    ' <Usage>
    '   Call Me.LoadFormWording()
    ' </Usage>
    ' ----------------------------------------------------------------------
    Private Sub LoadFormWording()
        ' Every visible caption comes from GetWording, so changing the language only needs the
        ' wording table plus a new call to this method.
        Text = AP_Name

        ' The per-value labels below start hidden or at zero and stay that way until LoadTabState
        ' fills in real counts.
        Label_Form_Info.Text = ""

        Button_BuyNow.Text = Me.PF.GetWording("Button_BuyNow", True)
        ' The buy button gets its caption but stays hidden; nothing in this method shows it again.
        Button_BuyNow.Visible = False

        ' 1st Page
        TabPage_Status.ToolTip = Me.PF.GetWording("TabPage_Status", True)
        Label_TabState_Title.Text = Me.PF.GetWording("TabPage_Status", True)
        Label_AB_BackedUp.Text = Me.PF.GetWording("lb_BackedUp", True)
        Label_AB_Pending.Text = Me.PF.GetWording("lb_Pending", True)
        Label_AB_BackedUpV.Visible = False
        Label_AB_BackedUpV.Text = Me.PF.GetWording("FilesAndSize", True).Replace("%value1", "0").Replace("%value2", "0")
        Label_AB_PendingV.Visible = False
        Label_AB_PendingV.Text = Me.PF.GetWording("FilesAndSize", True).Replace("%value1", "0").Replace("%value2", "0")
        Label_NB_BackedUp.Text = Me.PF.GetWording("lb_BackedUpNow", True)
        Label_NowBackupFile.Text = ""
        Label_Backup_NowState.Text = ""
        Label_AB_PV.Text = "0 %"
        Label_NB_PV.Text = "0 %"

        ' 2nd Page
        TabPage_BackedUpItems.ToolTip = Me.PF.GetWording("TabPage_BackedUpItems", True)
        Label_TabBackedUpItems_Title.Text = Me.PF.GetWording("TabPage_BackedUpItems", True)
        Label_RulesTitle.Text = Me.PF.GetWording("TabPage_BackedUpItems_Title", True)
        ' Columns 1 to 3 are rules, backup size and total size; CheckRuleIsBackup compares columns
        ' 2 and 3 by this order.
        ListView_Rules.Columns(1).HeaderText = Me.PF.GetWording("BackedUpItems_Column_Rules", True)
        ListView_Rules.Columns(2).HeaderText = Me.PF.GetWording("BackedUpItems_Column_BackupSize", True)
        ListView_Rules.Columns(3).HeaderText = Me.PF.GetWording("BackedUpItems_Column_TotalSize", True)
        Button_AddFolder.Text = Me.PF.GetWording("Button_AddFolder", True)
        Button_AddFile.Text = Me.PF.GetWording("Button_AddFile", True)
        Button_Apply1.Text = Me.PF.GetWording("Button_Apply", True)

        ' 3rd Page
        TabPage_AdvSetting.ToolTip = Me.PF.GetWording("TabPage_AdvSetting", True)
        Label_TabAdvSetting_Title.Text = Me.PF.GetWording("TabPage_AdvSetting", True)
        CheckBox_ShowOverlayIcon.Text = Me.PF.GetWording("lb_ShowOverlayIcon", True)
        CheckBox_ShowPop_BackupFinish.Text = Me.PF.GetWording("lb_ShowPop_BackupFinish", True)
        CheckBox_ShowPop_Schedule.Text = Me.PF.GetWording("lb_ShowPop_Schedule", True)
        CheckBox_ShowPop_NotBackup.Text = Me.PF.GetWording("lb_ShowPop_NotBackup", True)
        Label_FileType.Text = Me.PF.GetWording("lb_ExcludedFileType", True)
        Label_EnterFileType.Text = Me.PF.GetWording("lb_ExcludedFileType", True)
        Button_Add.Text = Me.PF.GetWording("Button_Add", True)
        Label_EnterFileType.Text = Me.PF.GetWording("lb_EnterFileType", True)
        Button_Apply2.Text = Me.PF.GetWording("Button_Apply", True)

        ' 4th Page
        TabPage_Schedule.ToolTip = Me.PF.GetWording("TabPage_Schedule", True)
        Label_TabSchedule_Title.Text = Me.PF.GetWording("TabPage_Schedule", True)
        RadioButton_ContinousBackup.Text = Me.PF.GetWording("RadioButton_ContinousBackup", True)
        RadioButton_ScheduleBackup.Text = Me.PF.GetWording("RadioButton_ScheduleBackup", True)
        Label_Shcedule_From.Text = Me.PF.GetWording("lb_Shcedule_From", True)
        Label_Shcedule_To.Text = Me.PF.GetWording("lb_Shcedule_To", True)
        Button_Apply3.Text = Me.PF.GetWording("Button_Apply", True)
        ' The title fonts below are set after this call, so they are the last fonts applied to
        ' these four labels.
        Me.PF.ChangeFormLabelFontToSystemFort(Me)

        ' One font is built from the default control font family with the size and style of the
        ' backed-up-items title, and it is shared by all four tab titles so they look the same.
        Dim newfont As System.Drawing.Font = New Drawing.Font(Control.DefaultFont.FontFamily.Name, Label_TabBackedUpItems_Title.Font.SizeInPoints, Label_TabBackedUpItems_Title.Font.Style)
        Label_TabAdvSetting_Title.Font = newfont
        Label_TabBackedUpItems_Title.Font = newfont
        Label_TabSchedule_Title.Font = newfont
        Label_TabState_Title.Font = newfont
    End Sub

    Private Sub TabControl_Backup_SelectedPageChanged(ByVal sender As System.Object, ByVal e As LidorSystems.IntegralUI.ObjectEventArgs) Handles TabControl_Backup.SelectedPageChanged
        ' Handlers can fire before PF is assigned, for example while the form is still being set
        ' up; each loader reads PF, so the handler leaves early in that case.
        If Me.PF Is Nothing Then Exit Sub
        If TabControl_Backup.SelectedPage.Index = 0 Then
            ' The status page is hidden while LoadTabState rewrites many labels and shown again
            ' afterwards, so the user does not see it half updated.
            TabPage_Status.Hide()
            Me.LoadTabState()
            TabPage_Status.Show()
        ElseIf TabControl_Backup.SelectedPage.Index = 1 Then
            ' Leaving the status tab stops the refresh timer, so status reloads do not run behind
            ' the other tabs; LoadTabState starts it again when index 0 is selected.
            If ReloadSataeTimer IsNot Nothing Then ReloadSataeTimer.Stop()
            Me.LoadTabRule()
        ElseIf TabControl_Backup.SelectedPage.Index = 2 Then
            If ReloadSataeTimer IsNot Nothing Then ReloadSataeTimer.Stop()
            Me.LoadTabAdvSetting()
        ElseIf TabControl_Backup.SelectedPage.Index = 3 Then
            If ReloadSataeTimer IsNot Nothing Then ReloadSataeTimer.Stop()
            Me.LoadTabSchedule()
        End If
    End Sub


    ''' <summary>
    ''' The timer is stopped before the refresh, and LoadTabState starts it again as its last step
    ''' while the status tab is selected, so ticks come one second after each refresh ends.
    ''' Application.DoEvents inside LoadTabState therefore cannot run a second tick refresh. If
    ''' LoadTabState throws before its end, the timer stays stopped.
    ''' </summary>
    Private Sub ReloadSataeTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ReloadSataeTimer.Tick
        ReloadSataeTimer.Stop()
        LoadTabState()
    End Sub

    Private Sub PictureBox_PauseBackup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox_PauseBackup.Click
        ' The picture shows the action the user can take next: Play while backup is paused, Pause
        ' while it runs.
        If PF.Backup_Enable Then
            PictureBox_PauseBackup.Image = My.Resources.Button_Green_Play
            PF.Backup_Enable = False

        Else
            PictureBox_PauseBackup.Image = My.Resources.Button_Green_Pause
            PF.Backup_Enable = True
            ' Resuming also sets Backup_DBNeedReload, so the next backup pass works from reloaded
            ' data rather than data from before the pause.
            PF.Backup_DBNeedReload = True
        End If
    End Sub

    Private Sub LoadTabState()
        ' The timer is created only once. Because the Tick handler uses Handles on this field,
        ' assigning a new instance here attaches that handler automatically.
        If ReloadSataeTimer Is Nothing Then
            ReloadSataeTimer = New System.Windows.Forms.Timer
            ReloadSataeTimer.Interval = 1000
            ReloadSataeTimer.Enabled = True
        End If

        ' CountBackupAndSync runs first so that the file counts and sizes read below are current
        ' for this refresh.
        Me.PF.CountBackupAndSync()
        Dim SizeString As Long
        Dim Temp As String = Me.PF.GetWording("FilesAndSize", True)
        Temp = Temp.Replace("%value1%", Me.PF.Backup_ProcessedFiles)
        Label_AB_BackedUp.Text = Me.PF.GetWording("lb_BackedUp", True) & Temp.Replace("%value2%", Me.PF.SizeStrFromLength(Me.PF.Info_BackupFinishSize))

        Temp = Me.PF.GetWording("FilesAndSize", True)
        ' Pending files are total minus processed; for example, 120 total and 45 processed shows
        ' 45 backed up and 75 pending.
        Temp = Temp.Replace("%value1%", Me.PF.Backup_TotalFiles - Me.PF.Backup_ProcessedFiles)
        Label_AB_Pending.Text = Me.PF.GetWording("lb_Pending", True) & Temp.Replace("%value2%", Me.PF.SizeStrFromLength(Me.PF.Info_BackupWaitSize))

        SizeString = 0
        SizeString = Me.PF.Info_BackupPercent

        Try
            If SizeString > 0 Then
                Try
                    ' A percentage that has reached 100 while bytes are still waiting is shown as
                    ' 99, so "100 %" appears only when nothing is left. For example, 100 with 2 MB
                    ' waiting shows 99.
                    If SizeString = 100 And Me.PF.Info_BackupWaitSize > 0 Then
                        SizeString = 99
                    End If
                    Label_AB_PV.Text = SizeString & " %"
                    ' An out-of-range value makes the ProgressBar setter throw; the inner Catch
                    ' swallows it, leaving the label already updated and the bar at its old value.
                    ProgressBar_AllBackup.Value = SizeString
                Catch ex As Exception
                End Try
            Else
                Label_AB_PV.Text = "0 %"
                ProgressBar_AllBackup.Value = 0
            End If
        Catch ex As Exception
        End Try

        Try
            ' When nothing is finished and nothing is waiting, the overall display is forced to 0
            ' %, whatever percentage was reported.
            If (PF.Info_BackupWaitSize + PF.Info_BackupFinishSize) = 0 Then
                Label_AB_PV.Text = "0 %"
                ProgressBar_AllBackup.Value = 0
            End If
        Catch ex As Exception

        End Try

        If Me.PF.Backup_Enable = True Then
            ' Both scan status and event status equal to 0 is the idle case, so the per-file bar
            ' shows 100 % and the current-file labels are cleared.
            If Me.PF.BackupState_BackupScanStatus = 0 And Me.PF.BackupState_BackupEventStatus = 0 Then
                Label_NB_PV.Text = "100 %"
                ProgressBar_NowBackup.Value = 100

                Label_Backup_NowState.Text = ""
                Label_NowBackupFile.Text = ""
                Label_NB_BackedUp.Text = Me.PF.GetWording("", True)
                Label_NowBackupFileSize.Text = ""
            Else
                PictureBox_PauseBackup.Image = My.Resources.Button_Green_Pause
                Dim diffHours As Integer
                Dim diffDays As Integer
                Dim Temp2 As String
                Dim diffs As Double
                Temp = Me.PF.GetWording("Backup_EstimatedTime", True)
                Try
                    ' DateDiff counts whole hour boundaries from now until the expected finish
                    ' time. The result picks "< 1" below 24, "7 <" above 168, and otherwise a
                    ' rounded day count.
                    diffHours = DateDiff(DateInterval.Hour, Now, Me.PF.Info_BackupWillFinishTime)

                    If diffHours < 24 Then

                        diffs = DateDiff(DateInterval.Minute, Now, Me.PF.Info_BackupWillFinishTime) * 100
                        diffs = diffs / 1440

                        Temp2 = diffs
                        If Temp2.Length >= 3 Then
                            Temp2 = Temp2.Substring(0, 3)
                        End If

                        Temp = Temp.Replace("%value%", "< 1")
                    Else
                        If diffHours > 168 Then
                            Temp = Temp.Replace("%value%", "7 <")
                        Else
                            ' Hours divided by 24 is a Double, and storing it in an Integer rounds
                            ' it to the nearest value, with halves going to the even number. For
                            ' example, 50 hours gives 2.08, which becomes 2 days, and 36 hours
                            ' gives 1.5, which also becomes 2.
                            diffDays = diffHours / 24
                            Temp = Temp.Replace("%value%", diffDays)
                        End If
                    End If
                Catch ex As Exception
                    ' Any failure while building the estimate, such as an invalid finish time,
                    ' leaves the state label blank instead of showing a half-filled template.
                    Temp = ""
                End Try

                Label_Backup_NowState.Text = Temp
                Label_NowBackupFile.Text = PF.GetNameFromPath(Me.PF.BackupState_OnProcessingBackupFile)
                ' An empty file name means no file is in progress, so the "backed up now" caption
                ' and the size text are cleared instead of showing "0 / 0".
                If Label_NowBackupFile.Text = "" Then
                    Label_NB_BackedUp.Text = ""
                    Label_NowBackupFileSize.Text = ""
                Else
                    Label_NB_BackedUp.Text = Me.PF.GetWording("lb_BackedUpNow", True)
                    Label_NowBackupFileSize.Text = Me.PF.SizeStrFromLength(Me.PF.BackupState_OnProcessingBackupFileProcessedSize) & _
                                                                                                    " / " & Me.PF.SizeStrFromLength(Me.PF.BackupState_OnProcessingBackupFileSize)
                End If
                Dim p As Integer = 0

                Try
                    ' The per-file percentage is processed bytes times 100 divided by the file
                    ' size. For example, 512 of 2048 bytes gives 25. A zero size makes the
                    ' division or the Integer conversion fail, and the Catch turns that into 0.
                    p = (Me.PF.BackupState_OnProcessingBackupFileProcessedSize * 100) / Me.PF.BackupState_OnProcessingBackupFileSize
                Catch ex As Exception
                    p = 0
                End Try
                ProgressBar_NowBackup.Value = p
                Label_NB_PV.Text = p & " %"
            End If
        Else
            ' While backup is paused, the current-file name is kept, and only the "backed up now"
            ' caption is cleared.
            If Label_NowBackupFile.Text = "" Then
                Label_NB_BackedUp.Text = ""
                Label_NowBackupFileSize.Text = ""
            Else
                Label_NB_BackedUp.Text = ""
            End If
            PictureBox_PauseBackup.Image = My.Resources.Button_Green_Play
            Temp = Me.PF.GetWording("Backup_LastRun", True)
            Try
                Dim diffMin As Long
                Dim diffHours As String
                ' The countdown is treated as minutes and shown as whole hours: under 60 shows 0,
                ' and 150 minutes gives 2.5, which rounds to even and shows 2.
                diffMin = Me.PF.BackupState_NoBackupCountDown
                If diffMin < 60 Then
                    Temp = Temp.Replace("%value1%", "0")
                Else
                    diffHours = CInt(diffMin / 60)
                    Temp = Temp.Replace("%value1%", diffHours)
                End If
                Temp = Temp.Replace("%value2%", Me.PF.Info_BackupWaitFiles)
                Temp = Temp.Replace("%value3%", Me.PF.SizeStrFromLength(Me.PF.Info_BackupWaitSize))
            Catch ex As Exception
                Temp = ""
            End Try
            Label_Backup_NowState.Text = Temp
        End If
        ' When both bars read zero, the "processing" wording replaces whatever caption was set
        ' above.
        If ProgressBar_AllBackup.Value = 0 And ProgressBar_NowBackup.Value = 0 Then
            Label_NB_BackedUp.Text = Me.PF.GetWording("backup.processing", True)
        End If

        ' Only one warning is shown, picked in this order: the 226 flags, then the PC-limit state,
        ' then the first-run notice, and last the problem-file report from the registry.
        If Me.PF.PC226 = True Or Me.PF.EXP226 = True Then
            Try
                Label_W.Links.Clear()

                Label_W.Text = Me.PF.GetWording("Msg_NS_Status226", True)
                ' Backup is turned off while the 226 message is shown. The registry branch below
                ' turns it on again once that condition clears and the label still holds this
                ' message.
                Me.PF.Backup_Enable = False
                Label_NowBackupFile.Text = ""

            Catch ex As Exception

            End Try


        ElseIf Me.PF.Backup_BackupPcOverLimit = True Then
            Try

                Label_W.Links.Clear()
                Dim Temp1 As String = ""
                Temp1 = vbCrLf & vbCrLf & Me.PF.GetWording("Form_BackupSetup_Fail_2_TransparentRichTextBox_Msg1", True)
                Try
                    ' The PC-limit wording gets the maximum PC count put in its placeholder; if
                    ' that value cannot be read, the template is shown unchanged.
                    Temp1 = Temp1.Replace("%value%", SAPI.Backup_MaxBackupPC)
                Catch ex As Exception

                End Try

                Label_W.Text = Temp1
                Label_W.Tag = ""
                If Me.RunOnecMsgbox_Pcoverlimit = True Then
                    RunOnecMsgbox_Pcoverlimit = False
                End If

            Catch ex As Exception

            End Try

        ElseIf Me.PF.Backup_FirstRun <> 1 Then
            Try
                Label_W.Links.Clear()
                Label_W.Text = Me.PF.GetWording("Form_BackupSetup_Activate_TransparentRichTextBox_Msg3", True)
                Label_W.Tag = ""
                ' Setting Backup_FirstRun to 1 here means this activation notice appears on a
                ' single refresh, and later refreshes go on to the problem-file report.
                Me.PF.Backup_FirstRun = 1
            Catch ex As Exception

            End Try
        Else
            Dim rkeyBackup As Microsoft.Win32.RegistryKey = Nothing
            Dim ProblemFileCountOK As Long
            Dim ProblemFileCountNotOK As Long
            Try
                ' Each value under this per-user key is named by a file path. Its data is
                ' "text|reason", and the text before the first bar becomes the row text.
                rkeyBackup = Me.PF.OpenCurrentUserReg("SOFTWARE\OBSAZA\OmniStore\YoStore\" & Me.PF.GetUID & "\ProblemFiles\Backup", False)
                If rkeyBackup Is Nothing Then
                    Label_W.Links.Clear()
                    ' A missing key means there are no problem files. If the label was still
                    ' showing the 226 message, backup is turned back on before the label is
                    ' cleared.
                    If Label_W.Text = Me.PF.GetWording("Msg_NS_Status226", True) Then Me.PF.Backup_Enable = True
                    Label_W.Text = ""
                Else
                    ' Problem files are reported only when both statuses are 0, so the message
                    ' appears after a pass has finished, not while it is running.
                    If rkeyBackup.ValueCount > 0 And Me.PF.BackupState_BackupScanStatus = 0 And Me.PF.BackupState_BackupEventStatus = 0 Then
                        If rkeyBackup.ValueCount > 0 Then
                            ProblemFileCountOK = 0
                            ProblemFileCountNotOK = 0

                            Try
                                Dim vns() As String = rkeyBackup.GetValueNames
                                Dim valueName As String = ""
                                If vns IsNot Nothing Then
                                    For Each valueName In vns
                                        Try
                                            Dim lvck As New System.Windows.Forms.ListViewItem
                                            Dim PF_Reason As String = ""
                                            Try
                                                ' The reason is the trimmed part after the first
                                                ' "|". A value with no bar leaves the reason empty,
                                                ' and that file is counted as not OK.
                                                PF_Reason = CStr(rkeyBackup.GetValue(valueName)).Split("|").GetValue(1)
                                                PF_Reason = PF_Reason.Trim()
                                            Catch ex As Exception

                                            End Try
                                            lvck.Text = CStr(rkeyBackup.GetValue(valueName)).Split("|").GetValue(0)
                                            lvck.SubItems.Add(Me.PF.GetNameFromPath(valueName))
                                            If Me.PF.GetParentPathFromPath(valueName) = "" Then
                                                lvck.SubItems.Add(valueName)
                                            Else
                                                lvck.SubItems.Add(Me.PF.GetParentPathFromPath(valueName))
                                            End If

                                            ' Reasons -20, -10 and 221 count toward the OK total;
                                            ' Exit Try skips the not-OK increment. Every other
                                            ' reason, including an empty one, falls through to
                                            ' ProblemFileCountNotOK.
                                            If PF_Reason = "-20" Then
                                                ProblemFileCountOK += 1
                                                Exit Try
                                            ElseIf PF_Reason = "-10" Then
                                                ProblemFileCountOK += 1
                                                Exit Try
                                            ElseIf PF_Reason = "221" Then
                                                ProblemFileCountOK += 1
                                                Exit Try
                                            End If
                                            ProblemFileCountNotOK += 1
                                        Catch ex As Exception

                                        End Try
                                        ' After more than 15 entries, each further entry yields to
                                        ' the message loop, so a long list does not freeze the
                                        ' window.
                                        If ProblemFileCountOK + ProblemFileCountNotOK > 15 Then
                                            Application.DoEvents()
                                        End If
                                    Next

                                End If

                            Catch ex As Exception

                            End Try

                            Label_W.Links.Clear()
                            Dim ctx As String = ""
                            Dim Iloc As Integer = 0
                            If ProblemFileCountOK > 0 Then
                                ' Both message variants put the last sync time in %value1% and the
                                ' number of registry values in %value2%. That number counts every
                                ' entry, not only the OK ones.
                                ctx = Me.PF.GetWording("Form_status_backupfinish_someunsuccess", True).Replace("%value1%", Me.PF.Sync_LastSyncTime)
                                ctx = ctx.Replace("%value2%", rkeyBackup.ValueCount)
                                ' Iloc marks where the view-detail wording begins, so the link
                                ' added below covers only that appended text. For example, a
                                ' 40-character message plus a 12-character suffix gives a link
                                ' from 40 with length 12.
                                Iloc = ctx.Length
                                ctx = ctx & Me.PF.GetWording("Form_status_syncfinish_viewdetail", True)
                                Label_W.Text = ctx
                                ' The "LOG" tag makes the next link click open the log dialog
                                ' instead of the upgrade page.
                                Label_W.Tag = "LOG"
                                Label_W.Links.Add(Iloc, ctx.Length - Iloc)
                                Label_W.Visible = True
                            ElseIf ProblemFileCountNotOK > 0 Then
                                ' When only not-OK files exist, the same message is shown with no
                                ' detail link attached.
                                ctx = Me.PF.GetWording("Form_status_backupfinish_someunsuccess", True).Replace("%value1%", Me.PF.Sync_LastSyncTime)
                                ctx = ctx.Replace("%value2%", rkeyBackup.ValueCount)
                                Label_W.Text = ctx
                                Label_W.Visible = True
                            End If

                        End If
                    End If
                    rkeyBackup.Close()

                End If
            Catch ex As Exception

            Finally
                If rkeyBackup IsNot Nothing Then rkeyBackup.Close()
            End Try

        End If

        ' The per-file size, percentage, bar and caption are shown or hidden together, based on
        ' whether a current file name is displayed.
        If Label_NowBackupFile.Text = "" Then
            Label_NowBackupFileSize.Visible = False
            Label_NB_PV.Visible = False
            ProgressBar_NowBackup.Visible = False
            Label_NB_BackedUp.Visible = False
        Else
            Label_NowBackupFileSize.Visible = True
            Label_NB_PV.Visible = True
            ProgressBar_NowBackup.Visible = True
            Label_NB_BackedUp.Visible = True
        End If
        ' A Nothing SelectedPage is treated like the status tab, so the timer still restarts
        ' during the first load, before any page has been selected.
        If TabControl_Backup.SelectedPage Is Nothing OrElse TabControl_Backup.SelectedPage.Index = 0 Then
            ReloadSataeTimer.Start()
        End If
    End Sub


    ''' <summary>
    ''' Colors a rule row by its sizes. It turns green only when the backup size equals the total
    ''' size and that size is not a plain zero; every other row is black.
    ''' </summary>
    Private Sub CheckRuleIsBackup(ByRef it As ListViewItem)
        ' StyleFromParent must be off, or the sub-items would use the row's style and the colors
        ' set below would have no effect.
        CType(it.SubItems(1), ListViewSubItem).StyleFromParent = False
        CType(it.SubItems(2), ListViewSubItem).StyleFromParent = False
        CType(it.SubItems(3), ListViewSubItem).StyleFromParent = False
        If CType(it.SubItems(2), ListViewSubItem).Text = CType(it.SubItems(3), ListViewSubItem).Text Then
            ' A value starting with "0" but not "0." counts as zero. "0 B" in both columns stays
            ' black, while "0.5 KB" in both columns turns green.
            If CType(it.SubItems(2), ListViewSubItem).Text.Trim.StartsWith("0") And Not CType(it.SubItems(2), ListViewSubItem).Text.Trim.StartsWith("0.") Then
                CType(it.SubItems(1), ListViewSubItem).NormalStyle.TextColor = Color.Black
                CType(it.SubItems(2), ListViewSubItem).NormalStyle.TextColor = Color.Black
                CType(it.SubItems(3), ListViewSubItem).NormalStyle.TextColor = Color.Black

                ' The selected style gets the same color as the normal style, so a row keeps its
                ' color while it is highlighted.
                CType(it.SubItems(1), ListViewSubItem).SelectedStyle.TextColor = Color.Black
                CType(it.SubItems(2), ListViewSubItem).SelectedStyle.TextColor = Color.Black
                CType(it.SubItems(3), ListViewSubItem).SelectedStyle.TextColor = Color.Black
            Else
                CType(it.SubItems(1), ListViewSubItem).NormalStyle.TextColor = Color.Green
                CType(it.SubItems(2), ListViewSubItem).NormalStyle.TextColor = Color.Green
                CType(it.SubItems(3), ListViewSubItem).NormalStyle.TextColor = Color.Green

                CType(it.SubItems(1), ListViewSubItem).SelectedStyle.TextColor = Color.Green
                CType(it.SubItems(2), ListViewSubItem).SelectedStyle.TextColor = Color.Green
                CType(it.SubItems(3), ListViewSubItem).SelectedStyle.TextColor = Color.Green
            End If
        Else
            ' Different backup and total sizes mean the rule is not fully backed up, so the row is
            ' black whatever the values are.
            CType(it.SubItems(1), ListViewSubItem).NormalStyle.TextColor = Color.Black
            CType(it.SubItems(2), ListViewSubItem).NormalStyle.TextColor = Color.Black
            CType(it.SubItems(3), ListViewSubItem).NormalStyle.TextColor = Color.Black


            CType(it.SubItems(1), ListViewSubItem).SelectedStyle.TextColor = Color.Black
            CType(it.SubItems(2), ListViewSubItem).SelectedStyle.TextColor = Color.Black
            CType(it.SubItems(3), ListViewSubItem).SelectedStyle.TextColor = Color.Black
        End If

    End Sub


    ' ----------------------------------------------------------------------
    ' <Purpose>
    '   Sub handles when different rule selected.
    ' </Purpose>
    ' <Usage>
    '   Call Me.ListView_Rules_AfterSelect()
    ' </Usage>
    ' ----------------------------------------------------------------------
    Private Sub ListView_Rules_AfterSelect(ByVal sender As Object, ByVal e As ObjectEventArgs) Handles ListView_Rules.AfterSelect
        Try
            Dim sit As ListViewSubItem

            Dim selectItem As ListViewItem = ListView_Rules.SelectedItem
            If selectItem Is Nothing Then
                Exit Sub
            End If
            ' The first sub-item gets the detail icon and the fifth gets the delete icon, each
            ' tagged with a matching string; a row with fewer than five sub-items fails here, and
            ' the Catch swallows it.
            sit = CType(selectItem.SubItems(0), ListViewSubItem)
            sit.Image = My.Resources.detail
            sit.Tag = "detail"
            sit = CType(selectItem.SubItems(4), ListViewSubItem)
            sit.Image = My.Resources.delete
            sit.Tag = "delete"
            ' The colors are applied again on selection because setting these sub-item styles can
            ' replace the earlier ones; UpdateCurrentView then redraws the list so the new icons
            ' and colors show.
            Me.CheckRuleIsBackup(selectItem)
            ListView_Rules.UpdateCurrentView()
        Catch ex As Exception

        End Try

    End Sub


#End Region

End Class

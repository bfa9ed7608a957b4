' Drives two tabs of the backup settings dialog. The advanced tab loads pop-up, overlay-icon and
' excluded-file-type options from PF. The schedule tab stores the chosen days as comma-separated
' 1-based positions, a start time, and a stop time worked out from start hour plus duration.
' Button_Apply3 tracks unsaved edits: changes enable it, and saving or loading disables it. The
' window can be dragged using the offset m_o, which MouseDown records and the MouseMove handlers
' read. AccountInfoTimer polls the server through SAPI for backup size and free space, which feed
' the status label and the Buy Now button.
Imports System.IO
Imports GalviZo.Account
Imports GalviZo.TransferItem
Imports obsaZaDLL.StorageSystem
Imports LidorSystems.IntegralUI
Imports System.Data.SQLite
Imports GalviZo.BackupSetting
Imports System.Windows
Imports System.Drawing.Drawing2D
Imports LidorSystems.IntegralUI.Containers.TabControl
Imports LidorSystems.IntegralUI.Lists
Imports LidorSystems.IntegralUI.Style
Imports GalviZo.BackupSetting.RootPic
Imports obsaZaDLL

Partial Public Class BackupSetting
    Inherits System.Windows.Forms.Form

#Region "TabAdvSetting"


    Private Sub LoadTabAdvSetting()

        ' The checkbox shows the overlay icon, so it holds the inverse of the stored hide flag.
        CheckBox_ShowOverlayIcon.Checked = Not PF.HideBackupOverlayIcon

        CheckBox_ShowPop_BackupFinish.Checked = PF.ShowBackupPopUP_ItemFinish
        CheckBox_ShowPop_NotBackup.Checked = PF.ShowBackupPopUP_NoBackup
        CheckBox_ShowPop_Schedule.Checked = PF.ShowBackupPopUP_Schedule

        ' The stored value is in seconds and is turned into whole days. For example, 604800
        ' becomes 7. The division yields a Double that is rounded back into a Long, so 129600 (1.5
        ' days) becomes 2.
        Dim int_Days As Long = PF.ShowBackupPopUP_NoBackupDays
        Try
            int_Days = int_Days / 86400
        Catch ex As System.Exception
            int_Days = 7
        End Try
        ' A stored zero, or a failed conversion, falls back to a default of 7 days.
        If int_Days = 0 Then int_Days = 7
        TrackBar_ShowPop_NotBackup.Value = int_Days
        ' The %value% placeholder is replaced in the label text itself. Once replaced it is gone,
        ' so only the first load writes the day count into the text.
        CheckBox_ShowPop_NotBackup.Text = _
            CheckBox_ShowPop_NotBackup.Text.Replace("%value%", TrackBar_ShowPop_NotBackup.Value)

        ListBox_FileType.Items.Clear()
        Dim _FileTypes As String = PF.Backup_ExcludeFileType
        ' A value made only of separators and whitespace leaves the list empty. No items are built
        ' in that case.
        If (_FileTypes.Replace(PF.Backup_ExcludeFileType_SplitChar, "").Trim() = "") Then
        Else
            ' Blank entries between separators are skipped. The rest are added as stored, without
            ' trimming, and each starts checked.
            For Each _FileTypeItem As String In _FileTypes.Split(PF.Backup_ExcludeFileType_SplitChar)
                If _FileTypeItem.Trim = "" Then Continue For

                Dim lbi_Item As New LidorSystems.IntegralUI.Lists.ListBoxItem(_FileTypeItem)
                ListBox_FileType.Items.Add(lbi_Item)
                lbi_Item.Checked = True
            Next
        End If

        ' Clearing the input and disabling Apply2 makes the freshly loaded state count as
        ' unchanged.
        Me.TextBox_FileType.Text = ""
        Me.Button_Apply2.Enabled = False
    End Sub
#End Region

#Region "TabSchedule"

    ''' <summary>
    ''' Both radio handlers share this body and read RadioButton_ScheduleBackup.Checked, so the
    ''' result is the same whichever radio raised the event. Nothing happens while PF is Nothing.
    ''' </summary>
    Private Sub RadioButton_ContinousBackup_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton_ContinousBackup.CheckedChanged
        If PF Is Nothing Then Exit Sub
        If RadioButton_ScheduleBackup.Checked Then

            ListBox_SelectDays.Enabled = True
            ListBox_SelectDays.ColorStyle.BackColor = System.Drawing.Color.Transparent

            Me.ComboBox_From.Enabled = True
            Me.ComboBox_To.Enabled = True
        Else
            ListBox_SelectDays.Enabled = False
            Me.ListBox_SelectDays.ColorStyle.BackColor = Color.Silver
            ' Leaving schedule mode clears the checked days. A later Apply in continuous mode then
            ' saves an empty day list.
            Me.ListBox_SelectDays.CheckedItems.Clear()

            Me.ComboBox_From.Enabled = False
            Me.ComboBox_To.Enabled = False
        End If

        ' Any mode switch counts as an unsaved change.
        Me.Button_Apply3.Enabled = True
    End Sub

    Private Sub RadioButton_ScheduleBackup_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton_ScheduleBackup.CheckedChanged
        If PF Is Nothing Then Exit Sub
        If RadioButton_ScheduleBackup.Checked Then

            ListBox_SelectDays.Enabled = True
            ListBox_SelectDays.ColorStyle.BackColor = Color.Transparent

            Me.ComboBox_From.Enabled = True
            Me.ComboBox_To.Enabled = True
        Else
            ListBox_SelectDays.Enabled = False
            Me.ListBox_SelectDays.ColorStyle.BackColor = Color.Silver
            Me.ListBox_SelectDays.CheckedItems.Clear()

            Me.ComboBox_From.Enabled = False
            Me.ComboBox_To.Enabled = False
        End If

        Me.Button_Apply3.Enabled = True
    End Sub

    ''' <summary>
    ''' Sets the mode from PF.DisableBackupAutomation, where True means scheduled backup. Changing a
    ''' radio's Checked state can raise the CheckedChanged handlers above, which enable Apply3 and
    ''' may clear the days. Callers must therefore reset the Apply button afterwards.
    ''' </summary>
    Private Sub ChangeScheduleEnable()
        If PF Is Nothing Then Exit Sub
        Try
            If PF.DisableBackupAutomation Then
                RadioButton_ScheduleBackup.Checked = True 'schedule
                ListBox_SelectDays.Enabled = True
                ListBox_SelectDays.ColorStyle.BackColor = Color.Transparent
                ComboBox_From.Enabled = True
                ComboBox_To.Enabled = True
            Else
                RadioButton_ContinousBackup.Checked = True 'continuous
                ListBox_SelectDays.Enabled = False
                ListBox_SelectDays.ColorStyle.BackColor = Color.Silver
                ComboBox_From.Enabled = False
                ComboBox_To.Enabled = False
            End If
        Catch ex As System.Exception
        End Try
    End Sub

    ''' <summary>
    ''' Double-clicking toggles the check on the selected day.
    ''' </summary>
    Private Sub ListBox_SelectDays_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox_SelectDays.DoubleClick
        If ListBox_SelectDays.SelectedItem IsNot Nothing Then ListBox_SelectDays.SelectedItem.Checked = Not ListBox_SelectDays.SelectedItem.Checked
    End Sub


    ''' <summary>
    ''' Saves the mode first, then the days, start time and stop time. The stop time is derived from
    ''' the start time just saved, so this order matters.
    ''' </summary>
    Private Sub Button_Apply3_Click(sender As Object, e As EventArgs) Handles Button_Apply3.Click
        Try
            PF.DisableBackupAutomation = Me.RadioButton_ScheduleBackup.Checked
        Catch ex As System.Exception
        End Try

        'If radio button id switch to schedule backup and Checked item are empty,we will check all item
        If RadioButton_ScheduleBackup.Checked Then 'If backup schedule is enabled
            ' CheckScheduleApply returns False when no day is checked. In schedule mode every day
            ' is then checked, so a schedule is never saved with no days.
            If CheckScheduleApply() = False Then 'If Checked item are empty or null

                'Check all day
                Try
                    For I As Integer = 0 To ListBox_SelectDays.Items.Count - 1
                        ListBox_SelectDays.Items(I).Checked = True
                    Next
                Catch ex As Exception
                End Try
            End If
        End If

        Try

            'We need save all select days(from ListBox_SelectDays.CheckedItems) into database
            Dim _StringDays As String = ""
            Try
                Dim _Cou As Integer
                For _Cou = 0 To ListBox_SelectDays.Items.Count - 1
                    If ListBox_SelectDays.Items(_Cou).Checked Then
                        ' Each checked position is written 1-based. For example, items 0, 2 and 6
                        ' checked give "1,3,7".
                        _StringDays = _StringDays & IIf(_StringDays = "", "", ",") & CStr(_Cou + 1)
                    End If
                Next
            Catch ex As System.Exception
            End Try

            PF.Schedule_BackupDay = _StringDays

        Catch ex As System.Exception
        End Try


        Try
            ' The start time is accepted when both parts around ':' are numeric. "abc" has no
            ' second part, so GetValue(1) throws and the old start time is kept. And does not
            ' short-circuit, so both parts are always read.
            If IsNumeric(ComboBox_From.Text.Split(":").GetValue(0)) And IsNumeric(ComboBox_From.Text.Split(":").GetValue(1)) Then
                PF.Schedule_BackupStartTime = ComboBox_From.Text
            Else
                PF.Schedule_BackupStartTime = "00:00"
            End If
        Catch ex As Exception
        End Try

        Try
            'Save Stop time
            If IsNumeric(ComboBox_To.Text) Then
                Dim _Value As Integer
                ' Stop hour = start hour + duration hours, wrapped past midnight. Start "22:00"
                ' with duration "05" gives 27, then 3, saved as "03:00". Start minutes are
                ' dropped. A 24-hour duration makes stop equal start: "08:00" plus 24 gives
                ' "08:00". The start time must begin with a two-digit hour for Substring(0, 2).
                _Value = CInt(PF.Schedule_BackupStartTime.Substring(0, 2)) + CInt(ComboBox_To.Text)
                If _Value >= 24 Then _Value = _Value - 24
                If _Value < 10 Then
                    PF.Schedule_BackupStopTime = "0" & CStr(_Value) & ":00"
                Else
                    PF.Schedule_BackupStopTime = CStr(_Value) & ":00"
                End If
            Else
                ' A non-numeric duration also stores stop equal to start, which LoadTabSchedule
                ' reads back as 24 hours.
                PF.Schedule_BackupStopTime = PF.Schedule_BackupStartTime
            End If
        Catch ex As System.Exception
        End Try

        ' Saving leaves nothing pending. This also undoes the re-enable caused by checking days
        ' above.
        Me.Button_Apply3.Enabled = False

    End Sub

    ''' <summary>
    ''' Day items are built in Schedule_Day1..7 order, so item index i matches saved number i + 1.
    ''' </summary>
    Private Sub LoadTabSchedule()

        ListBox_SelectDays.Items.Clear()
        Dim _lbi As New ListBoxItem(PF.GetWording("Schedule_Day1", True))
        ListBox_SelectDays.Items.Add(_lbi)
        _lbi = New ListBoxItem(PF.GetWording("Schedule_Day2", True))
        ListBox_SelectDays.Items.Add(_lbi)
        _lbi = New ListBoxItem(PF.GetWording("Schedule_Day3", True))
        ListBox_SelectDays.Items.Add(_lbi)
        _lbi = New ListBoxItem(PF.GetWording("Schedule_Day4", True))
        ListBox_SelectDays.Items.Add(_lbi)
        _lbi = New ListBoxItem(PF.GetWording("Schedule_Day5", True))
        ListBox_SelectDays.Items.Add(_lbi)
        _lbi = New ListBoxItem(PF.GetWording("Schedule_Day6", True))
        ListBox_SelectDays.Items.Add(_lbi)
        _lbi = New ListBoxItem(PF.GetWording("Schedule_Day7", True))
        ListBox_SelectDays.Items.Add(_lbi)


        Dim _Int As Integer
        ' An empty saved string splits into a single blank entry, which is not numeric, so no day
        ' is checked.
        Dim _selected_Days() As String = PF.Schedule_BackupDay.Split(",")

        Try
            If _selected_Days.Length > 0 Then
                For _Int = 0 To _selected_Days.Length - 1
                    ' Non-numeric entries are skipped. Numbers outside 1..7 throw on the index and
                    ' are also skipped.
                    Try
                        If IsNumeric(_selected_Days(_Int)) Then
                            ' A saved "3" checks item index 2.
                            ListBox_SelectDays.Items(CInt(_selected_Days(_Int)) - 1).Checked = True
                        End If
                    Catch ex As Exception
                    End Try
                Next
            Else
                For _Int = 0 To ListBox_SelectDays.Items.Count - 1
                    ListBox_SelectDays.Items(_Int).Checked = False
                Next
            End If
            ListBox_SelectDays.SelectedItem = Nothing
        Catch ex As System.Exception
        End Try


        Try
            ComboBox_From.Text = PF.Schedule_BackupStartTime
            ' Reverses the save: ComboBox_To shows the duration in hours. Equal times mean 24.
            ' Both values are zero-padded "HH:MM", so the string comparison orders them correctly.
            ' "22:00" to "03:00" gives 3 + 24 - 22 = 5, shown as "05". "08:00" to "17:00" gives
            ' "09".
            If PF.Schedule_BackupStartTime = PF.Schedule_BackupStopTime Then
                ComboBox_To.Text = "24"
            ElseIf PF.Schedule_BackupStartTime > PF.Schedule_BackupStopTime Then
                _Int = CInt(PF.Schedule_BackupStopTime.Substring(0, 2)) + 24 - CInt(PF.Schedule_BackupStartTime.Substring(0, 2))
                ComboBox_To.Text = IIf(_Int > 9, CStr(_Int), "0" & CStr(_Int))
            Else
                _Int = CInt(PF.Schedule_BackupStopTime.Substring(0, 2)) - CInt(PF.Schedule_BackupStartTime.Substring(0, 2))
                ComboBox_To.Text = IIf(_Int > 9, CStr(_Int), "0" & CStr(_Int))
            End If
        Catch ex As System.Exception
        End Try

        ' Applying the mode can raise the radio handlers, so Apply3 is disabled only after this
        ' call.
        ChangeScheduleEnable()

        Me.Button_Apply3.Enabled = False
    End Sub
#End Region


    ''' <summary>
    ''' Picking a start time marks the schedule as changed.
    ''' </summary>
    Private Sub ComboBox_From_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox_From.SelectedIndexChanged
        Me.Button_Apply3.Enabled = True
    End Sub

    ''' <summary>
    ''' Picking a duration marks the schedule as changed.
    ''' </summary>
    Private Sub ComboBox_To_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox_To.SelectedIndexChanged
        Me.Button_Apply3.Enabled = True
    End Sub

    ''' <summary>
    ''' Checking or unchecking a day recomputes Apply3. Unchecking the last day disables it.
    ''' </summary>
    Private Sub ListBox_SelectDays_AfterCheck(ByVal sender As System.Object, ByVal e As LidorSystems.IntegralUI.ObjectEventArgs) Handles ListBox_SelectDays.AfterCheck
        CheckScheduleApply()
    End Sub


    ''' <summary>
    ''' Enables Apply3 exactly when at least one day is checked, and returns that state. It has no
    ''' other side effect.
    ''' </summary>
    Private Function CheckScheduleApply() As Boolean

        Dim _IsCheckItemExist As Boolean = False
        Dim _Cou As Integer
        For _Cou = 0 To ListBox_SelectDays.Items.Count - 1
            If ListBox_SelectDays.Items(_Cou).Checked Then _IsCheckItemExist = True
        Next

        If _IsCheckItemExist Then
            Button_Apply3.Enabled = True
        Else
            Button_Apply3.Enabled = False
        End If

        CheckScheduleApply = Button_Apply3.Enabled

    End Function


    ''' <summary>
    ''' The new location is the cursor plus the offset from MouseDown. With the form at (100,100)
    ''' and the press at (150,110), m_o is (-50,-10). Moving the cursor to (200,130) puts the form
    ''' at (150,120).
    ''' </summary>
    Private Sub Form2_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        Try
            If e.Button = System.Windows.Forms.MouseButtons.Left Then
                ' Relocate the form while the user moves the mouse
                Dim m_p As Point
                m_p = MousePosition
                m_p.Offset(m_o.X, m_o.Y)
                Location = m_p
            End If
        Catch ex As System.Exception
        End Try
    End Sub
    ''' <summary>
    ''' Handles presses on both the form and the title picture box, so either one can start a drag.
    ''' </summary>
    Private Sub Form2_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown, PictureBox_Title.MouseDown
        ' The offset from the cursor to the window's corner, kept while the window is dragged.
        m_o = New Point(Me.Location.X - MousePosition.X, Me.Location.Y - MousePosition.Y)
    End Sub

    ''' <summary>
    ''' Same dragging logic as the form's handler, for drags that start on the title picture box.
    ''' </summary>
    Private Sub PictureBox_Title_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_Title.MouseMove
        Try
            If e.Button = System.Windows.Forms.MouseButtons.Left Then
                ' Relocate the form while the user moves the mouse
                Dim m_p As Point
                m_p = MousePosition
                m_p.Offset(m_o.X, m_o.Y)
                Location = m_p
            End If
        Catch ex As System.Exception
        End Try
    End Sub

    Private Sub _FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        Try
            ' The form disposes itself once it has closed.
            Me.Dispose()
        Catch ex As System.Exception
        End Try
    End Sub

    Private Sub BackupSetting_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try

            ' Both timers are stopped so no tick runs against a closing form.
            If IsNothing(AccountInfoTimer) = False Then AccountInfoTimer.Stop()
            If IsNothing(ReloadSataeTimer) = False Then ReloadSataeTimer.Stop()

        Catch ex As System.Exception
        End Try
    End Sub

    Private Sub PictureBox_Close_Click(sender As System.Object, e As System.EventArgs)
        Dim file1 As String = ""
        Dim bmp1 As System.Windows.Forms.PictureBox = Nothing
        Try

            If System.IO.File.Exists(file1) Then
                Dim img1 As System.Drawing.Image = System.Drawing.Image.FromFile(file1)
            End If

            ' Stopping the timers before setting DialogResult keeps a tick from firing while the
            ' dialog closes.
            If IsNothing(AccountInfoTimer) = False Then AccountInfoTimer.Stop()
            If IsNothing(ReloadSataeTimer) = False Then ReloadSataeTimer.Stop()
        Catch ex As System.Exception
        End Try
        ' Setting DialogResult closes the form when it was shown with ShowDialog.
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub PictureBox_Close_MouseLeave(sender As System.Object, e As System.EventArgs)
        Dim file1 As String = ""
        Dim bmp1 As System.Windows.Forms.PictureBox = Nothing
        If System.IO.File.Exists(file1) Then
            Dim img1 As System.Drawing.Image = System.Drawing.Image.FromFile(file1)
        End If
    End Sub

    Private Sub AccountInfoTimer_Tick(sender As System.Object, e As System.EventArgs) Handles AccountInfoTimer.Tick

        ' The timer is stopped while the server calls run, so ticks do not overlap. It is
        ' restarted only when a call fails or there is no connection, which retries later. After a
        ' success it stays stopped.
        AccountInfoTimer.Stop()

        ' SAPI is created on the first tick and reused on later ticks.
        If IsNothing(SAPI) Then
            SAPI = ServerAPI.GetServerAPI(PF, "")
        End If

        '取得空間資訊
        If SAPI.IsConnected() = True Then
            If SAPI.API_GetInfo() = False Then
                AccountInfoTimer.Start()
            End If
        Else
            '先檢查是否可以上網
            If PF.IsConnectionToWWW() Then
                ' When not connected, a new token is requested before asking for account info. A
                ' failure at any step restarts the timer for another try.
                If SAPI.API_RequestToken_New("", True) Then
                    If SAPI.API_GetInfo() = False Then
                        AccountInfoTimer.Start()
                    End If
                Else
                    AccountInfoTimer.Start()
                End If
            Else
                AccountInfoTimer.Start()
            End If

        End If


        ' -1 marks a value that was not obtained. The status label is updated only when both
        ' values are known.
        Dim long_freevolume As Long = -1
        Dim long_backupfoldersize As Long = -1
        If SAPI.IsConnected = True Then

            ' userPInfo is read as ';'-separated "key:value" pairs, and the loop stops at the
            ' first freecapacity. For example, "freecapacity:20480" gives 20480. A value that
            ' fails to convert gives 0.
            Dim _InfoItems() As String = SAPI.userPInfo.Split(";")
            Try
                For I As Integer = 0 To _InfoItems.Length - 1
                    '有找到資料
                    Dim _value As String = ""
                    _value = _InfoItems(I).Split(":").GetValue(0)
                    Try

                        Select Case _value
                            Case "freecapacity"
                                Try
                                    long_freevolume = _InfoItems(I).Split(":").GetValue(1)
                                Catch ex As Exception
                                    long_freevolume = 0
                                End Try
                                Exit For

                        End Select
                    Catch ex As System.Exception

                    End Try
                Next
            Catch ex As System.Exception
            End Try

            'Get backup size
            Dim result1 As ServerAPI.SumFolderSizeReturn = Nothing
            Try
                result1 = SAPI.API_SumFolderSize("0")
            Catch ex As System.Exception
            End Try
            ' A status of "0" marks a successful size query. The size is then taken as a byte
            ' count.
            If result1.status = "0" Then
                long_backupfoldersize = result1.size
            End If

        End If

        If long_freevolume >= 0 And long_backupfoldersize >= 0 Then
            ' Free capacity is multiplied by 1024*1024 before formatting, so it is treated as
            ' megabytes. For example, 20480 becomes 21474836480 bytes.
            Label_Form_Info.Text = PF.GetWording("Backup_Status", True).Replace("%value1%", PF.SizeStrFromLength(long_backupfoldersize)).Replace("%value2%", PF.SizeStrFromLength(long_freevolume * 1024 * 1024))
        End If

        ' The threshold is 11264 in the same megabyte units. An unobtained value (-1) is below it,
        ' so Buy Now also shows when the server cannot be reached.
        If long_freevolume < 11 * 1024 Then
            Button_BuyNow.Visible = True
        Else
            Button_BuyNow.Visible = False
        End If

    End Sub

#Region "Combo Box"
    Private Sub Button_BuyNow_Click(sender As System.Object, e As System.EventArgs) Handles Button_BuyNow.Click
        Try
            ' Opens the upgrade address from the localized wording table with the shell's default
            ' handler.
            Process.Start(PF.GetWording("URL_Upgrade", True))
        Catch ex As System.Exception
        End Try
    End Sub
    ''' <summary>
    ''' Text that matches no list entry exactly is reset to "00:00". Only listed start times can be
    ''' saved this way.
    ''' </summary>
    Private Sub ComboBox_From_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox_From.TextChanged
        Dim _IsExist As Boolean = False
        Dim _ComboBoxItem As String = ""
        For Each _ComboBoxItem In ComboBox_From.Items
            If ComboBox_From.Text = _ComboBoxItem Then _IsExist = True
        Next

        If _IsExist = False Then
            ComboBox_From.Text = "00:00"
        End If
    End Sub

    ''' <summary>
    ''' Text that matches no list entry exactly is reset to a 24-hour duration.
    ''' </summary>
    Private Sub ComboBox_To_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox_To.TextChanged
        Dim _IsExist As Boolean = False
        Dim _ComboBoxItem As String = ""
        For Each _ComboBoxItem In ComboBox_To.Items
            If ComboBox_To.Text = _ComboBoxItem Then _IsExist = True
        Next

        If _IsExist = False Then
            ComboBox_To.Text = "24"
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Columns 0 and 4 are pinned at 28 and 24, and column 3 takes the remaining width minus 10.
    ''' Width 600 with columns 1 and 2 at 254 and 105 leaves 600 - 28 - 254 - 105 - 24 - 10 = 179.
    ''' </summary>
    Private Sub ListView_Rules_ColumnResized(ByVal sender As System.Object, ByVal e As LidorSystems.IntegralUI.ObjectEventArgs) Handles ListView_Rules.ColumnResized

        Try
            ListView_Rules.Columns(0).Width = 28
        Catch ex As System.Exception
        End Try

        Try
            ListView_Rules.Columns(4).Width = 24
        Catch ex As System.Exception
        End Try

        Try
            If ListView_Rules.Width > ListView_Rules.Columns(0).Width + ListView_Rules.Columns(2).Width + ListView_Rules.Columns(1).Width + ListView_Rules.Columns(4).Width + 10 Then
                ListView_Rules.Columns(3).Width = ListView_Rules.Width - ListView_Rules.Columns(0).Width - ListView_Rules.Columns(2).Width - ListView_Rules.Columns(1).Width - ListView_Rules.Columns(4).Width - 10
            Else
                Try
                    ListView_Rules.Columns(0).Width = 28
                Catch ex As System.Exception
                End Try
                Try
                    ListView_Rules.Columns(1).Width = 254
                Catch ex As System.Exception
                End Try
                Try
                    ListView_Rules.Columns(2).Width = 105
                Catch ex As System.Exception
                End Try
                Try
                    ListView_Rules.Columns(4).Width = 24
                Catch ex As System.Exception
                End Try
                ListView_Rules.Columns(3).Width = ListView_Rules.Width - ListView_Rules.Columns(0).Width - ListView_Rules.Columns(2).Width - ListView_Rules.Columns(1).Width - ListView_Rules.Columns(4).Width - 10
            End If

        Catch ex As System.Exception
        End Try

        Try
            ' Column 5 is kept hidden by a zero width.
            ListView_Rules.Columns(5).Width = 0
        Catch ex As System.Exception

        End Try

    End Sub

End Class

' Manages two tabs of the backup settings form: the list of folders and files to back up, and the
' file-type and notification options. Each rules row has five sub-items: a button, the path, the
' processed size, the total size and a second button. LoadTabRule fills the rows from the stored
' rule table. The add and delete handlers change only the list, and Button_Apply1_Click later
' rewrites the stored rules and restarts the backup process. The option controls only enable
' Button_Apply2, whose click saves every option at once; each Apply click disables its button
' again.
Imports obsaZaDLL.PublicFunction
Imports LidorSystems.IntegralUI
Imports LidorSystems.IntegralUI.Containers
Imports LidorSystems.IntegralUI.Lists

Partial Public Class BackupSetting
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Handles a click on a row's sub-item, dispatching on the sub-item's Tag. "delete" asks before
    ''' removing the row, and "detail" opens the row's path (sub-item 1) with explorer.exe. Clicks
    ''' on sub-items with any other tag only reach the reset at the end.
    ''' </summary>
    Private Sub ListView_Rules_AfterSubItemSelect(ByVal sender As System.Object, ByVal e As LidorSystems.IntegralUI.ObjectEventArgs) Handles ListView_Rules.AfterSubItemSelect
        Try
            If CType(e.Object, ListViewSubItem).Tag = "delete" Then
                ' The confirmation text puts the row's displayed path in place of %value%.
                ' Removing the row changes only the list; the stored rules stay as they are until
                ' Button_Apply1 is clicked, which this step enables.
                If MsgBox(PF.GetWording("Msg_DeleteItem", True).Replace("%value%", ListView_Rules.SelectedItem.SubItems.Item(1).Text), MsgBoxStyle.YesNo, PF.GetWording("Msg_CancelBackup", True)) = MsgBoxResult.Yes Then
                    ListView_Rules.SelectedItem.Remove()
                    ListView_Rules.UpdateCurrentView()
                    Button_Apply1.Enabled = True
                End If
            ElseIf CType(e.Object, ListViewSubItem).Tag = "detail" Then
                Dim strExplorerPath As String = ""
                ' The Windows folder's explorer.exe, e.g. "C:\Windows\explorer.exe". A system with
                ' no Windows folder (Mono) gives "explorer.exe", looked up on PATH.
                strExplorerPath = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.Windows), "explorer.exe")

                Dim processinfo As ProcessStartInfo
                processinfo = New ProcessStartInfo(strExplorerPath)
                ' The path is wrapped in quotes so a path with spaces reaches explorer as one
                ' argument. The leading space keeps it apart from the program name.
                processinfo.Arguments = " """ & ListView_Rules.SelectedItem.SubItems.Item(1).Text & """"
                ' A failed launch, such as a missing path, is swallowed without telling the user.
                Try
                    processinfo.UseShellExecute = True
                    processinfo.Verb = "open"
                    System.Diagnostics.Process.Start(processinfo)
                Catch ex As System.Exception
                End Try
                processinfo = Nothing
            End If
        Catch ex As Exception

        End Try
        ' Runs on every outcome, including caught errors, so no sub-item is left selected and a
        ' later click on the same button selects it again.
        ListView_Rules.SelectedSubItem = Nothing
    End Sub

    ''' <summary>
    ''' Before the selection moves, clears the images on sub-items 0 and 4 of the row being left.
    ''' Any error, such as a row with fewer than five sub-items, is ignored.
    ''' </summary>
    Private Sub ListView_Rules_BeforeSelect(ByVal sender As System.Object, ByVal e As LidorSystems.IntegralUI.ObjectCancelEventArgs) Handles ListView_Rules.BeforeSelect
        Dim subitemlist As ListViewSubItem = Nothing
        Try
            Dim itemlist As ListViewItem = ListView_Rules.SelectedItem
            If itemlist Is Nothing Then
                Exit Sub
            Else
                If Not itemlist Is Nothing Then
                    subitemlist = itemlist.SubItems.Item(0)
                    subitemlist.Image = Nothing
                    subitemlist = itemlist.SubItems.Item(4)
                    subitemlist.Image = Nothing
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Adds a folder rule after two checks. A path that is not on a local disk only warns, and OK
    ''' continues. A synced folder always stops. The new folder is then merged with the existing
    ''' rows: it is not added if it equals or lies inside a listed folder, and listed folders or
    ''' files inside it are removed.
    ''' </summary>
    Private Sub Button_AddFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_AddFolder.Click
        Dim strPath As String = ""
        FolderBrowserDialog1.Description = Button_AddFolder.Text
        If FolderBrowserDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            strPath = FolderBrowserDialog1.SelectedPath
            If PF.Backup_IsLocalDiskPath(strPath) = False Then
                If MsgBox(PF.GetWording("Msg_ItemCannotSuccess_Backup", True), MsgBoxStyle.OkCancel, AP_Name) = MsgBoxResult.Cancel Then
                    Exit Sub
                End If
            End If
            If PF.CheckFolderIsSync(strPath) = True Then
                MsgBox(PF.GetWording("Msg_SyncItemCanNotBackup", True), MsgBoxStyle.OkOnly, AP_Name)
                Exit Sub
            End If

            If IO.Directory.Exists(strPath) = True Then
                ' Drive roots such as "C:\" are only three characters long and are never added.
                If strPath.Length > 3 Then
                    Dim needadd As Boolean
                    Dim cchange As String
                    Dim csource As String
                    ' Comparisons use lower-cased, trimmed text, so paths that differ only in case
                    ' count as equal.
                    cchange = strPath.ToLower(System.Globalization.CultureInfo.CurrentCulture).Trim
                    ' The trailing separator keeps folder prefixes exact. Without it, "c:\data"
                    ' would count as containing "c:\database".
                    If cchange.EndsWith(IO.Path.DirectorySeparatorChar) = False Then
                        cchange = cchange & IO.Path.DirectorySeparatorChar
                    End If
                    needadd = True
                    Dim itemsaver As New ArrayList
                    Dim itemlist As LidorSystems.IntegralUI.Lists.ListViewItem
                    For Each itemlist In ListView_Rules.Items
                        csource = itemlist.SubItems.Item(1).Text.ToLower(System.Globalization.CultureInfo.CurrentCulture).Trim
                        ' Only rows whose path still exists are compared. A row whose folder or
                        ' file is gone neither blocks the new folder nor gets removed.
                        If IO.Directory.Exists(itemlist.SubItems.Item(1).Text.Trim) = True Then
                            If csource.EndsWith(IO.Path.DirectorySeparatorChar) = False Then
                                csource = csource & IO.Path.DirectorySeparatorChar
                            End If
                            ' New folder below a listed one, e.g. "c:\data\photos\" starts with
                            ' "c:\data\": the listed folder already covers it, so it is not added.
                            If cchange.Length > csource.Length Then
                                If cchange.IndexOf(csource) = 0 Then
                                    needadd = False
                                End If
                            End If
                            ' Listed folder below the new one, e.g. new "c:\data\" and listed
                            ' "c:\data\photos\": the listed row is marked for removal because the
                            ' new rule covers it.
                            If csource.Length > cchange.Length Then
                                If csource.IndexOf(cchange) = 0 Then
                                    itemsaver.Add(itemlist)
                                End If
                            End If
                            If csource = cchange Then
                                needadd = False
                            End If
                        ElseIf IO.File.Exists(itemlist.SubItems.Item(1).Text.Trim) = True Then
                            ' A listed file inside the new folder, e.g. "c:\data\a.txt" under
                            ' "c:\data\", is marked for removal. The file path has no trailing
                            ' separator, so this is a plain prefix test.
                            If csource.IndexOf(cchange) = 0 Then
                                itemsaver.Add(itemlist)
                            End If
                        End If
                    Next
                    Dim i As Integer
                    ' Marked rows are removed only after the loop, so the Items collection being
                    ' enumerated is not changed during the For Each.
                    If itemsaver.Count > 0 Then
                        For i = 0 To itemsaver.Count - 1
                            CType(itemsaver(i), LidorSystems.IntegralUI.Lists.ListViewItem).Remove()
                        Next
                    End If
                    itemsaver.Clear()
                    itemsaver = Nothing
                    ' Builds the row in the same five-sub-item layout as LoadTabRule, so sub-item
                    ' 1 is the path for the other handlers. The row gets no ToolTip, so
                    ' Button_Apply1 reads its path from the text.
                    If needadd = True Then
                        itemlist = Nothing
                        Dim subitemlist As LidorSystems.IntegralUI.Lists.ListViewSubItem = Nothing
                        Dim buttonlist As Button = Nothing
                        itemlist = New LidorSystems.IntegralUI.Lists.ListViewItem
                        ListView_Rules.Items.Add(itemlist)
                        subitemlist = New LidorSystems.IntegralUI.Lists.ListViewSubItem
                        buttonlist = New Button
                        buttonlist.Size = New Size(18, 18)
                        subitemlist.Control = buttonlist
                        itemlist.SubItems.Add(subitemlist)
                        subitemlist = New LidorSystems.IntegralUI.Lists.ListViewSubItem
                        subitemlist.Text = strPath
                        itemlist.SubItems.Add(subitemlist)
                        subitemlist = New LidorSystems.IntegralUI.Lists.ListViewSubItem
                        subitemlist.Text = PF.SizeStrFromLength(PF.BackupState_RuleProcessedSize(strPath))
                        itemlist.SubItems.Add(subitemlist)
                        subitemlist = New LidorSystems.IntegralUI.Lists.ListViewSubItem
                        subitemlist.Text = PF.SizeStrFromLength(PF.BackupState_RuleTotalSize(strPath))
                        itemlist.SubItems.Add(subitemlist)
                        subitemlist = New LidorSystems.IntegralUI.Lists.ListViewSubItem
                        buttonlist = New Button
                        buttonlist.Size = New Size(18, 18)
                        subitemlist.Control = buttonlist
                        itemlist.SubItems.Add(subitemlist)
                        ' Called on the finished row, as LoadTabRule does for stored rules.
                        CheckRuleIsBackup(itemlist)
                        ListView_Rules.UpdateCurrentView()
                        Button_Apply1.Enabled = True
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds a single file rule with the same local-disk and sync checks as a folder. The file is
    ''' not added if a listed folder contains it or if the same file is already listed. Listed
    ''' folders whose path starts with the file's path are removed.
    ''' </summary>
    Private Sub Button_AddFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_AddFile.Click
        Dim strPath As String = ""
        OpenFileDialog1.Multiselect = False
        OpenFileDialog1.Title = Button_AddFile.Text
        OpenFileDialog1.FileName = ""

        If OpenFileDialog1.ShowDialog = DialogResult.OK Then
            strPath = OpenFileDialog1.FileName
            If PF.Backup_IsLocalDiskPath(strPath) = False Then
                If MsgBox(PF.GetWording("Msg_ItemCannotSuccess_Backup", True), MsgBoxStyle.OkCancel, AP_Name) = MsgBoxResult.Cancel Then
                    Exit Sub
                End If
            End If
            If PF.CheckFolderIsSync(strPath) = True Then
                MsgBox(PF.GetWording("Msg_SyncItemCanNotBackup", True), MsgBoxStyle.OkOnly, AP_Name)
                Exit Sub
            End If

            If IO.File.Exists(strPath) = True Then
                If strPath.Length > 3 Then
                    Dim needadd As Boolean
                    Dim cchange As String
                    Dim csource As String
                    ' No trailing separator here: the file path is matched as-is against folder
                    ' prefixes and against listed file paths.
                    cchange = strPath.ToLower(System.Globalization.CultureInfo.CurrentCulture).Trim
                    needadd = True
                    Dim itemsaver As New ArrayList
                    Dim itemlist As LidorSystems.IntegralUI.Lists.ListViewItem
                    For Each itemlist In ListView_Rules.Items
                        csource = itemlist.SubItems.Item(1).Text.ToLower(System.Globalization.CultureInfo.CurrentCulture).Trim
                        If IO.Directory.Exists(itemlist.SubItems.Item(1).Text.Trim) = True Then
                            If csource.EndsWith(IO.Path.DirectorySeparatorChar) = False Then
                                csource = csource & IO.Path.DirectorySeparatorChar
                            End If
                            ' A file under a listed folder, e.g. "c:\data\a.txt" under "c:\data\",
                            ' is already covered and is not added.
                            If cchange.Length > csource.Length Then
                                If cchange.IndexOf(csource) = 0 Then
                                    needadd = False
                                End If
                            End If
                            If csource.Length > cchange.Length Then
                                If csource.IndexOf(cchange) = 0 Then
                                    itemsaver.Add(itemlist)
                                End If
                            End If
                        ElseIf IO.File.Exists(itemlist.SubItems.Item(1).Text.Trim) = True Then
                            ' The exact comparison is lower-cased and trimmed, so the same file
                            ' listed with different case counts as a duplicate.
                            If csource = cchange Then
                                needadd = False
                            End If
                        End If
                    Next
                    Dim i As Integer
                    ' As in the folder handler, removal waits until enumeration of Items has
                    ' finished.
                    If itemsaver.Count > 0 Then
                        For i = 0 To itemsaver.Count - 1
                            CType(itemsaver(i), LidorSystems.IntegralUI.Lists.ListViewItem).Remove()
                        Next
                    End If
                    itemsaver.Clear()
                    itemsaver = Nothing
                    ' Same row layout as the folder handler, again with no ToolTip.
                    If needadd = True Then
                        itemlist = Nothing
                        Dim subitemlist As LidorSystems.IntegralUI.Lists.ListViewSubItem = Nothing
                        Dim buttonlist As Button = Nothing
                        itemlist = New LidorSystems.IntegralUI.Lists.ListViewItem
                        ListView_Rules.Items.Add(itemlist)
                        subitemlist = New LidorSystems.IntegralUI.Lists.ListViewSubItem
                        buttonlist = New Button
                        buttonlist.Size = New Size(18, 18)
                        subitemlist.Control = buttonlist
                        itemlist.SubItems.Add(subitemlist)
                        subitemlist = New LidorSystems.IntegralUI.Lists.ListViewSubItem
                        subitemlist.Text = strPath
                        itemlist.SubItems.Add(subitemlist)
                        subitemlist = New LidorSystems.IntegralUI.Lists.ListViewSubItem
                        subitemlist.Text = PF.SizeStrFromLength(PF.BackupState_RuleProcessedSize(strPath))
                        itemlist.SubItems.Add(subitemlist)
                        subitemlist = New LidorSystems.IntegralUI.Lists.ListViewSubItem
                        subitemlist.Text = PF.SizeStrFromLength(PF.BackupState_RuleTotalSize(strPath))
                        itemlist.SubItems.Add(subitemlist)
                        subitemlist = New LidorSystems.IntegralUI.Lists.ListViewSubItem
                        buttonlist = New Button
                        buttonlist.Size = New Size(18, 18)
                        subitemlist.Control = buttonlist
                        itemlist.SubItems.Add(subitemlist)
                        CheckRuleIsBackup(itemlist)
                        ListView_Rules.UpdateCurrentView()
                        Button_Apply1.Enabled = True
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the list back as the stored rules. Every stored rule is deleted, then each row's path
    ''' is added again. Stored entries that no kept row covers are then passed to
    ''' Backup_ClearAllSubOIconAWO. Finally the process is ended by name, Backup_ReflashExplorer
    ''' runs, and the service is started.
    ''' </summary>
    Private Sub Button_Apply1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Apply1.Click
        Try
            Dim i As Integer
            ' The table is read once, before any deletion, and that snapshot is reused below to
            ' find which rules were dropped.
            Dim ruletable As System.Collections.SortedList = PF.Backup_GetRuleListFromRuletable()
            Dim itemlist As LidorSystems.IntegralUI.Lists.ListViewItem
            Dim CurItem_Path As String

            Try
                If ruletable.Count <> 0 Then
                    For i = 0 To ruletable.Count - 1
                        ' Blank entries are skipped, both here and when the table is loaded.
                        If Not (ruletable.GetByIndex(i).ToString.Trim = "") Then
                            CurItem_Path = ruletable.GetByIndex(i).ToString.Trim
                            PF.Backup_DelRule(CurItem_Path)
                        End If
                    Next
                End If
            Catch ex As Exception

            End Try


            Dim hasDel As Boolean = False


            Dim index As Integer = 0

            For Each itemlist In ListView_Rules.Items
                CurItem_Path = CType(itemlist.SubItems.Item(1), LidorSystems.IntegralUI.Lists.ListViewSubItem).Text.Trim
                ' A loaded row keeps its stored path in the tooltip; a missing path's text has a notice before it.
                If itemlist.ToolTip <> "" Then CurItem_Path = itemlist.ToolTip.Trim
                Try
                    ' A failure to add one rule is swallowed, and the remaining rows are still
                    ' added.
                    PF.Backup_AddRule(CurItem_Path)
                Catch ex As Exception

                End Try
                Try
                    ' Blanks every snapshot entry that starts with this row's path, compared
                    ' lower-case. Example: stored "c:\data" and "c:\old" with only "c:\data" left
                    ' in the list; after the loop only "c:\old" is non-blank. A stored "c:\data\x"
                    ' would also be blanked by the "c:\data" row.
                    For index = 0 To ruletable.Count - 1
                        Try
                            Dim RuleString As String = ruletable.GetByIndex(index).ToString.Trim
                            If RuleString.ToLower(System.Globalization.CultureInfo.InvariantCulture).IndexOf(CurItem_Path.ToLower(System.Globalization.CultureInfo.InvariantCulture)) = 0 Then
                                ruletable.SetByIndex(index, "")
                            End If
                        Catch ex As Exception

                        End Try
                    Next
                Catch ex As Exception

                End Try
            Next
            ' Whatever stays non-blank was in the stored table but is no longer under any row.
            For index = 0 To ruletable.Count - 1
                Try
                    Dim RuleString As String = ruletable.GetByIndex(index).ToString.Trim
                    If RuleString <> "" Then
                        PF.Backup_ClearAllSubOIconAWO(RuleString, True)
                    End If
                Catch ex As Exception

                End Try
            Next


            Dim backupProcess() As System.Diagnostics.Process = Nothing
            Try
                backupProcess = System.Diagnostics.Process.GetProcessesByName("BriveriaWSService")
            Catch ex As Exception

            End Try
            ' Only the first process found with that name is killed. If GetProcessesByName failed,
            ' the array is still Nothing, so this line throws and the outer Catch skips the
            ' refresh and restart.
            If backupProcess.Length > 0 Then
                backupProcess(0).Kill()
            End If
            ' Process.Kill does not wait for the process to exit. This fixed 2000 ms pause is all
            ' that separates the kill from the refresh and the restart.
            System.Threading.Thread.Sleep(2000)
            PF.Backup_ReflashExplorer("", True)
            ' The engine reads the rules as it starts, and nothing else here starts it again.
            PF.RunBackupService(True)
        Catch ex As Exception

        End Try
        ' Runs even after a caught error, so the Apply button is disabled whether or not the rules
        ' were saved.
        Button_Apply1.Enabled = False
    End Sub

    ''' <summary>
    ''' Rebuilds the list from the stored rule table, skipping blank entries. A rule whose path
    ''' exists as neither a file nor a folder is shown in red, with a localized notice in front of
    ''' its path. The Apply button ends disabled because the list now matches what is stored.
    ''' </summary>
    Private Sub LoadTabRule()
        ListView_Rules.Items.Clear()
        Dim ruletable As System.Collections.SortedList = PF.Backup_GetRuleListFromRuletable()
        Dim itemlist As ListViewItem
        Dim i As Integer
        Dim buttonlist As Button = Nothing
        Try
            If ruletable.Count <> 0 Then
                For i = 0 To ruletable.Count - 1
                    If Not (ruletable.GetByIndex(i).ToString.Trim = "") Then
                        itemlist = New ListViewItem
                        Dim subitemlist As ListViewSubItem
                        subitemlist = New ListViewSubItem
                        buttonlist = New Button
                        buttonlist.Size = New Size(18, 18)
                        subitemlist.Control = buttonlist
                        itemlist.SubItems.Add(subitemlist)
                        subitemlist = New ListViewSubItem
                        subitemlist.Text = ruletable.GetByIndex(i).ToString
                        Try
                            ' The empty branches leave an existing file or folder in the default
                            ' style. Only a path that is neither gets the red notice.
                            If IO.File.Exists(ruletable.GetByIndex(i).ToString) = True Then
                            ElseIf IO.Directory.Exists(ruletable.GetByIndex(i).ToString) Then
                            Else
                                subitemlist.NormalStyle.TextColor = Color.Red
                                subitemlist.SelectedStyle.TextColor = Color.Red
                                subitemlist.Text = "( " & PF.GetWording("Msg_Path_does_not_exist", True) & " ) " & subitemlist.Text
                            End If
                            ' The raw stored path goes into the ToolTip for every row, missing or
                            ' not. Button_Apply1 reads it from there instead of the text, which
                            ' may carry the notice.
                            itemlist.ToolTip = ruletable.GetByIndex(i).ToString
                        Catch ex As Exception

                        End Try

                        itemlist.SubItems.Add(subitemlist)
                        subitemlist = New ListViewSubItem
                        subitemlist.Text = PF.SizeStrFromLength(PF.BackupState_RuleProcessedSize(ruletable.GetByIndex(i).ToString))
                        itemlist.SubItems.Add(subitemlist)
                        subitemlist = New ListViewSubItem
                        subitemlist.Text = PF.SizeStrFromLength(PF.BackupState_RuleTotalSize(ruletable.GetByIndex(i).ToString))
                        itemlist.SubItems.Add(subitemlist)
                        subitemlist = New ListViewSubItem
                        buttonlist = New Button
                        buttonlist.Size = New Size(18, 18)
                        subitemlist.Control = buttonlist
                        itemlist.SubItems.Add(subitemlist)
                        ' Unlike the add handlers, the row joins the list only after all five
                        ' sub-items are built.
                        ListView_Rules.Items.Add(itemlist)
                        CheckRuleIsBackup(itemlist)
                    End If
                Next
            End If
        Catch ex As Exception

        End Try

        Button_Apply1.Enabled = False
    End Sub


    ''' <summary>
    ''' Adds the typed file type as a checked item. Empty text is ignored. A duplicate, compared
    ''' trimmed and case-insensitively, clears the text box and is not added. The text is stored as
    ''' typed, without trimming.
    ''' </summary>
    Private Sub Button_Add_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Add.Click
        ' Only the empty string is rejected here; text made only of spaces passes this test.
        If TextBox_FileType.Text = "" Then
            Exit Sub
        End If
        Try
            For Each itemlist As LidorSystems.IntegralUI.Lists.ListBoxItem In ListBox_FileType.Items
                If TextBox_FileType.Text.Trim.ToLower = itemlist.Text.Trim.ToLower Then
                    TextBox_FileType.Text = ""
                    Exit Sub
                End If
            Next
        Catch ex As Exception

        End Try
        Try
            Dim itemlist As LidorSystems.IntegralUI.Lists.ListBoxItem = New LidorSystems.IntegralUI.Lists.ListBoxItem(TextBox_FileType.Text)
            Dim index As Integer
            index = ListBox_FileType.Items.Add(itemlist)
            itemlist.Checked = True
        Catch ex As Exception

        End Try
        Button_Apply2.Enabled = True
    End Sub

    ''' <summary>
    ''' The option handlers below only enable Button_Apply2. Nothing is saved until it is clicked.
    ''' </summary>
    Private Sub CheckBox_ShowOverlayIcon_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox_ShowOverlayIcon.CheckedChanged
        Button_Apply2.Enabled = True
    End Sub


    Private Sub CheckBox_ShowPop_BackupFinish_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox_ShowPop_BackupFinish.CheckedChanged
        Button_Apply2.Enabled = True
    End Sub

    Private Sub CheckBox_ShowPop_Schedule_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox_ShowPop_Schedule.CheckedChanged
        Button_Apply2.Enabled = True
    End Sub

    Private Sub CheckBox_ShowPop_NotBackup_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox_ShowPop_NotBackup.CheckedChanged
        Button_Apply2.Enabled = True
    End Sub


    Private Sub ListBox_FileType_AfterCheck(ByVal sender As System.Object, ByVal e As LidorSystems.IntegralUI.ObjectEventArgs) Handles ListBox_FileType.AfterCheck
        Button_Apply2.Enabled = True
    End Sub

    ''' <summary>
    ''' Rewrites the check box label with the track bar value in place of %value%. This runs for any
    ''' change of Value, so setting it from code also enables Apply.
    ''' </summary>
    Private Sub TrackBar_ShowPop_NotBackup_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrackBar_ShowPop_NotBackup.ValueChanged
        Try
            CheckBox_ShowPop_NotBackup.Text = PF.GetWording("lb_ShowPop_NotBackup", True).Replace("%value%", CStr(TrackBar_ShowPop_NotBackup.Value))
            Button_Apply2.Enabled = True
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Saves every option from the current controls. Each setting has its own Try, so a failure in
    ''' one does not stop the others.
    ''' </summary>
    Private Sub Button_Apply2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Apply2.Click
        Dim itemlist As LidorSystems.IntegralUI.Lists.ListBoxItem
        Try
            Dim filelist As String
            filelist = ""
            For Each itemlist In ListBox_FileType.Items
                If itemlist.Checked Then
                    ' IIf puts the separator only between items. Checked ".tmp" and ".bak" give
                    ' ".tmp" + separator + ".bak", and one checked item gives no separator.
                    ' Unchecked types stay in the list box but are left out of the saved value.
                    filelist = filelist & IIf(filelist = "", "", PF.Backup_ExcludeFileType_SplitChar) & itemlist.Text
                End If
            Next
            PF.Backup_ExcludeFileType = filelist
        Catch ex As Exception

        End Try
        Try
            ' The setting is a hide flag, so it is stored as the opposite of the "show" check box.
            PF.HideBackupOverlayIcon = Not CheckBox_ShowOverlayIcon.Checked
        Catch ex As Exception

        End Try
        Try
            PF.ShowBackupPopUP_ItemFinish = CheckBox_ShowPop_BackupFinish.Checked
        Catch ex As Exception

        End Try
        Try
            PF.ShowBackupPopUP_Schedule = CheckBox_ShowPop_Schedule.Checked
        Catch ex As Exception

        End Try
        Try
            PF.ShowBackupPopUP_NoBackup = CheckBox_ShowPop_NotBackup.Checked
        Catch ex As Exception

        End Try
        Try
            ' The track bar value is multiplied by 86400 (24*60*60, the seconds in a day), so a
            ' value of 3 stores 259200.
            PF.ShowBackupPopUP_NoBackupDays = TrackBar_ShowPop_NotBackup.Value * 24 * 60 * 60
        Catch ex As Exception

        End Try
        Button_Apply2.Enabled = False
    End Sub
End Class

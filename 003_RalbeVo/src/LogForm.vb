''' <summary>
''' Shows the current user's failed-sync files, read from registry values under the
''' ProblemFiles\Sync key, and lets the user restart syncing. PF must be assigned before the form
''' loads, since every caption, registry path and action goes through it. Load sets localized
''' captions and starts a 100 ms timer. The first tick fills the list and then enables the restart
''' button. Clicking that button empties the sync key, re-enables sync, runs the backup service,
''' flags the database for reload and returns OK.
''' </summary>
Public Class LogForm
    Public PF As obsaZaDLL.PublicFunction
    Private WithEvents t1 As Timer
    Public PackageIsGoldPlus As Boolean = False

    Private Sub LogForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = PF.GetWording("file_tracking_details", True)
        Me.ListView1.Items.Clear()

        Me.ListView1.Columns(0).Text = PF.GetWording("MySync_LastSyncFile_Col2", True)
        Me.ListView1.Columns(1).Text = PF.GetWording("mysync_unseccess_col2", True)
        Me.ListView1.Columns(2).Text = PF.GetWording("PropTab_Location", True)
        Me.ListView1.Columns(3).Text = PF.GetWording("mysync_unseccess_col4", True)
        Me.ListView1.Columns(4).Text = PF.GetWording("form_column_recom_approach", True)
        Me.Label_W.Text = PF.GetWording("form_restart_sync_remind", True)
        Me.Button_SyncNow.Text = PF.GetWording("Btn_restart_sync", True)

        ' Stays disabled until the timer tick has finished filling the list.
        Me.Button_SyncNow.Enabled = False
        ' Defers the registry scan to a timer tick so the form is shown before the list is filled.
        t1 = New Timer : t1.Interval = 100 : t1.Enabled = True : t1.Start()
    End Sub

    Private Sub Button_SyncNow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_SyncNow.Click
        Try
            Dim refTarget As Microsoft.Win32.RegistryKey = PF.OpenCurrentUserReg("SOFTWARE\OBSAZA\OmniStore\YoStore\" + PF.GetUID + "\ProblemFiles", True)
            ' Passing False means a missing key raises no error. The key is recreated empty so the
            ' next scan starts clean. Any failure here, such as the parent key not opening, is
            ' swallowed.
            refTarget.DeleteSubKey("sync", False)
            refTarget.CreateSubKey("sync")
        Catch ex As Exception

        End Try


        PF.DisableSync = False


        PF.RunBackupService(True)
        PF.Backup_DBNeedReload = True

        ' When the form is shown with ShowDialog, this closes it and returns OK.
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub t1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles t1.Tick
        Dim i As Integer = 0, LastErrorValue As String
        ' Stopped at once, so the list is filled only on the first tick.
        Me.t1.Stop()
        Me.Label_Error.Visible = False

        Dim ErrorLogUpdated As Integer = 0
        Dim regSyncError As Microsoft.Win32.RegistryKey = PF.OpenCurrentUserReg("SOFTWARE\OBSAZA\OmniStore\YoStore\" + PF.GetUID + "\ProblemFiles\Sync", False)

        If Not regSyncError Is Nothing AndAlso regSyncError.ValueCount > 0 Then
            Dim arrayKey() As String = regSyncError.GetValueNames
            If Not arrayKey Is Nothing Then
                For Each nkey In arrayKey
                    i += 1
                    Try
                        Dim errorT As New ListViewItem
                        LastErrorValue = ""

                        Try
                            ' Each value is read as "text|code". For "abc|-10 ", the trimmed code
                            ' is "-10" and "abc" goes into the first column. Without a "|",
                            ' GetValue(1) throws, the code stays "", and the entry is only
                            ' counted.
                            LastErrorValue = CStr(regSyncError.GetValue(nkey)).Split("|").GetValue(1)
                            LastErrorValue = LastErrorValue.Trim
                        Catch ex As Exception

                        End Try

                        errorT.Text = CStr(regSyncError.GetValue(nkey)).Split("|").GetValue(0)

                        errorT.SubItems.Add(PF.GetNameFromPath(nkey))
                        ' A value name with no parent path is shown whole as its location.
                        If PF.GetParentPathFromPath(nkey) = "" Then
                            errorT.SubItems.Add(nkey)
                        Else
                            errorT.SubItems.Add(PF.GetParentPathFromPath(nkey))
                        End If

                        ' Only these three codes are listed, each with its own reason and solution
                        ' wording. Any other code just adds to ErrorLogUpdated.
                        If LastErrorValue = "-20" Then
                            errorT.SubItems.Add(PF.GetWording("File_log_reason1", True))
                            errorT.SubItems.Add(PF.GetWording("File_log_solution1", True))
                            Me.ListView1.Items.Add(errorT)
                        ElseIf LastErrorValue = "-10" Then
                            errorT.SubItems.Add(PF.GetWording("File_log_reason4", True))
                            errorT.SubItems.Add(PF.GetWording("File_log_solution4", True))
                            Me.ListView1.Items.Add(errorT)
                        ElseIf LastErrorValue = "221" Then
                            errorT.SubItems.Add(PF.GetWording("File_log_reason6", True))
                            errorT.SubItems.Add(PF.GetWording("Normal_CurrentPackage2", True))
                            Me.ListView1.Items.Add(errorT)
                        Else
                            ErrorLogUpdated += 1
                        End If
                    Catch ex As Exception

                    End Try

                    ' After the 15th entry, messages are pumped on each pass so the UI keeps
                    ' responding during long scans.
                    If i > 15 Then Application.DoEvents()
                Next
            End If
        End If
        If regSyncError IsNot Nothing Then regSyncError.Close()
        If ErrorLogUpdated > 0 Then
            ' The number of unlisted entries replaces %value% in the summary label.
            Me.Label_Error.Text = PF.GetWording("File_log_general_sync", True).Replace("%value%", ErrorLogUpdated)
            Me.Label_Error.Visible = True
        End If
        Me.Button_SyncNow.Enabled = True
    End Sub
End Class

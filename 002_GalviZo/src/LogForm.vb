''' <summary>
''' Lists the files recorded under the current user's ProblemFiles\Backup registry key, with each
''' file's recorded first field, name, location, reason and suggested approach. Load sets localized
''' captions and starts a timer whose single tick fills the list, so the registry is read only after
''' Load returns. Entries whose reason code is not one of three known codes are left out of the list
''' and counted in an error label. The restart handler empties that key and restarts backup, but
''' Load leaves its button hidden.
''' </summary>
Public Class LogForm

    ''' <summary>
    ''' Must be assigned before the form is shown, because Load and every handler call through it
    ''' without a null check.
    ''' </summary>
    Public PF As obsaZaDLL.PublicFunction
    ''' <summary>
    ''' Declared WithEvents so that t1_Tick can handle its Tick event.
    ''' </summary>
    Private WithEvents t1 As System.Windows.Forms.Timer
    Public PackageIsGoldPlus As Boolean = False

    Private Sub LogForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = PF.GetWording("file_tracking_details", True)
        Me.ListView1.Items.Clear()
        Me.ListView1.Columns.Item(0).Text = PF.GetWording("MySync_LastSyncFile_Col2", True)
        Me.ListView1.Columns.Item(1).Text = PF.GetWording("mysync_unseccess_col2", True)
        Me.ListView1.Columns.Item(2).Text = PF.GetWording("PropTab_Location", True)
        Me.ListView1.Columns.Item(3).Text = PF.GetWording("mysync_unseccess_col4", True)
        Me.ListView1.Columns.Item(4).Text = PF.GetWording("form_column_recom_approach", True)
        Me.Label_W.Text = PF.GetWording("form_restart_sync_remind", True)
        Me.Button_SyncNow.Text = PF.GetWording("Btn_restart_sync", True)
        Me.Button_SyncNow.Visible = False 'This button is not needed anymore
        Button_SyncNow.Enabled = False
        t1 = New System.Windows.Forms.Timer
        t1.Interval = 100
        ' One-shot: the first tick stops the timer, so the list is filled once, about 100 ms after
        ' Load.
        t1.Enabled = True
        t1.Start()
    End Sub

    Private Sub Button_SyncNow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_SyncNow.Click
        'remove the file log that exist in 
        Try
            ' Deletes the Backup subkey without an error if it is missing, then recreates it
            ' empty; any failure is swallowed, so the sync flags below are still set.
            Dim rg As Microsoft.Win32.RegistryKey = PF.OpenCurrentUserReg("SOFTWARE\OBSAZA\OmniStore\YoStore\" & PF.GetUID & "\ProblemFiles", True)
            rg.DeleteSubKey("Backup", False)
            rg.CreateSubKey("Backup")
        Catch ex As Exception

        End Try

        PF.DisableSync = False
        PF.RunBackupService(True)
        PF.Backup_DBNeedReload = True
        Me.DialogResult = Windows.Forms.DialogResult.OK

    End Sub
   
    Private Sub t1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles t1.Tick
        ' Stopped first so the tick body runs only once even if filling the list takes longer than
        ' the interval.
        t1.Stop()
        Dim Count As Integer = 0
        Label_Error.Visible = False
        Dim TotalWrong As Integer = 0
        ' Opened read-only; if the key is missing, rg is Nothing and the list stays empty with no
        ' error shown.
        Dim rg As Microsoft.Win32.RegistryKey = PF.OpenCurrentUserReg("SOFTWARE\OBSAZA\OmniStore\YoStore\" & PF.GetUID & "\ProblemFiles\Backup", False)
        If rg IsNot Nothing Then
            If rg.ValueCount > 0 Then
                Dim allvalues() As String = rg.GetValueNames
                If allvalues IsNot Nothing Then
                    For Each value As String In allvalues
                        Count += 1
                        Try
                            Dim lvi As ListViewItem = New ListViewItem
                            Dim TempReason As String = ""
                            Try
                                ' Each value is the file path, and its data looks like
                                ' "first|reason". For example, "x|-20" gives the reason "-20".
                                ' Data without "|" throws here, leaving the reason "", so the
                                ' entry is counted as unrecognized.
                                TempReason = CStr(rg.GetValue(value)).Split("|").GetValue(1)
                                TempReason = TempReason.Trim

                            Catch ex As Exception

                            End Try
                            lvi.Text = CStr(rg.GetValue(value)).Split("|").GetValue(0)
                            lvi.SubItems.Add(PF.GetNameFromPath(value))
                            ' A path with no parent part is shown whole as its own location.
                            If PF.GetParentPathFromPath(value) = "" Then
                                lvi.SubItems.Add(value)
                            Else
                                lvi.SubItems.Add(PF.GetParentPathFromPath(value))
                            End If
                            
                            ' Only the codes -20, -10 and 221 produce a row; any other code only
                            ' adds to TotalWrong.
                            If TempReason = "-20" Then
                                lvi.SubItems.Add(PF.GetWording("File_log_reason1", True))
                                lvi.SubItems.Add(PF.GetWording("File_log_solution1", True))
                                Me.ListView1.Items.Add(lvi)
                            ElseIf TempReason = "-10" Then
                                lvi.SubItems.Add(PF.GetWording("File_log_reason4", True))
                                lvi.SubItems.Add(PF.GetWording("File_log_solution4", True))
                                Me.ListView1.Items.Add(lvi)
                            ElseIf TempReason = "221" Then
                                lvi.SubItems.Add(PF.GetWording("File_log_reason6", True))
                                lvi.SubItems.Add(PF.GetWording("Normal_CurrentPackage2", True))
                                Me.ListView1.Items.Add(lvi)
                            Else
                                TotalWrong += 1
                            End If
                        Catch ex As Exception

                        End Try
                        ' After the first 15 entries, messages are pumped on every further entry
                        ' to keep the window responsive.
                        If Count > 15 Then
                            Application.DoEvents()
                        End If


                    Next
                End If
            End If
        End If
        If rg IsNot Nothing Then rg.Close()
        ' The count replaces %value% in the localized message; for example, 3 unrecognized entries
        ' put 3 in place of it.
        If TotalWrong > 0 Then
            'show error
            Label_Error.Text = PF.GetWording("File_log_general_3.0", True).Replace("%value%", TotalWrong)
            Label_Error.Visible = True
        End If
        Button_SyncNow.Enabled = True

    End Sub

   
End Class

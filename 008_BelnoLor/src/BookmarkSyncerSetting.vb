' A borderless settings window for bookmark sync, with a status tab and a settings tab. The status
' tab lists up to five recent sync entries and reloads them about once a second from a timer. The
' settings tab mirrors three browser flags held by PF, and Apply writes them back and triggers a
' backup run. A second timer handler retries account queries on SAPI until they succeed, then
' shows folder usage and free capacity. Dragging the form or its title picture moves the window.
Imports System.IO
Public Class BookmarkSyncerSetting
    Public PF As obsaZaDLL.PublicFunction
    Public SAPI As obsaZaDLL.ServerAPI
    ''' <summary>
    ''' Created lazily by LoadTabState; its tick stops it, reloads the list, and LoadTabState
    ''' restarts it, so refreshes never overlap.
    ''' </summary>
    Private WithEvents ReloadSataeTimer As Timer
    Private WithEvents AccountInfoTimer As Timer
#Region "Form event"
    Private Sub GalviZo_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LoadFormWording()
        ' Selecting the page may raise SelectedPageChanged, which returns at once if PF is not yet
        ' set.
        TabControl_BookmarkSyncer.SelectedPage = TabPage_Status
        LoadTabState()

        ' Setting TopMost on and then off raises the window above others once without leaving it
        ' pinned on top.
        Me.TopMost = True
        Me.TopMost = False
        PF.ChangeFormLabelFontToSystemFort(Me)
        ' Runs after the PF font call, so the two title labels end up with the default control
        ' font family at their own size and style.
        Dim NewFont As Font = New Font(Control.DefaultFont.FontFamily.Name, Me.Label_TabState_Title.Font.SizeInPoints, Me.Label_TabState_Title.Font.Style)
        Me.Label_TabState_Title.Font = NewFont
        Me.Label_TabSetting_Title.Font = NewFont
    End Sub

    Private Sub LoadFormWording()
        Me.Text = AP_Name

        ' The info label starts empty and the buy button hidden; AccountInfoTimer_Tick fills or
        ' shows them.
        Me.Label_Form_Info.Text = ""
        Me.Button_BuyNow.Text = PF.GetWording("Button_BuyNow", True)
        Me.Button_BuyNow.Visible = False

        'Tab1
        Me.TabPage_Status.ToolTip = PF.GetWording("TabPage_Status", True)
        Me.Label_TabState_Title.Text = PF.GetWording("TabPage_RecentlySynced", True)

        'Last Sync File List
        Me.ListView_LastSyncFile.Columns(0).HeaderText = PF.GetWording("BookMarkSync_LastSyncFile_Col1", True)
        Me.ListView_LastSyncFile.Columns(1).HeaderText = PF.GetWording("BookMarkSync_LastSyncFile_Col2", True)
        Me.ListView_LastSyncFile.Columns(2).HeaderText = PF.GetWording("BookMarkSync_LastSyncFile_Col3", True)


        'TabPage_AdvSetting
        Me.TabPage_AdvSetting.ToolTip = PF.GetWording("TabPage_GeneralSetting", True)  'Advanced setting
        Me.Label_TabSetting_Title.Text = PF.GetWording("TabPage_GeneralSetting", True)  'General setting
        Me.Label_SyncMyBookmark.Text = PF.GetWording("BookMarkSync_MyBookmark", True) 'Sync my bookmark from below browser(s)
        Me.CheckBox_IE.Text = PF.GetWording("BookMarkSync_Sync_IE", True) ' Microsoft Internet Explorer
        Me.CheckBox_Chrome.Text = PF.GetWording("BookMarkSync_Sync_Chrome", True) '  Google Chrome
        Me.CheckBox_FireFox.Text = PF.GetWording("BookMarkSync_Sync_FireFox", True) '  Mozilla Firefox
        Me.Button_Apply1.Text = PF.GetWording("Button_Apply", True)  'Apply
        Dim b_BRIVERIA As Boolean = False
        Dim RunFolderWithDelimeter As String = System.IO.Directory.GetParent(Application.ExecutablePath).FullName
        ' Appends a backslash only when the folder path lacks one, so the file name joins cleanly.
        RunFolderWithDelimeter &= IIf(RunFolderWithDelimeter.EndsWith("\"), "", "\")
        ' When this marker file sits beside the executable, only the IE checkbox stays visible.
        If System.IO.File.Exists(RunFolderWithDelimeter & "BRIVERIA.DAT") Then b_BRIVERIA = True
        If b_BRIVERIA Then
            Me.CheckBox_Chrome.Visible = False
            Me.CheckBox_FireFox.Visible = False
        End If
        Me.Label_Info.Text = PF.GetWording("Msg_BookmarkSyncer_share_between_accounts", True)
    End Sub

    Private Sub TabControl_Backup_SelectedPageChanged(ByVal sender As Object, ByVal e As LidorSystems.IntegralUI.ObjectEventArgs) Handles TabControl_BookmarkSyncer.SelectedPageChanged
        If PF Is Nothing Then Exit Sub
        If Me.TabControl_BookmarkSyncer.SelectedPage.Index = 0 Then 'tabstate 
            ' The page is hidden while its list is rebuilt and shown again afterwards.
            Me.TabPage_Status.Hide()
            LoadTabState()

            Me.TabPage_Status.Show()
        ElseIf Me.TabControl_BookmarkSyncer.SelectedPage.Index = 1 Then
            ' Leaving the status tab stops the periodic reload; returning calls LoadTabState,
            ' which restarts it.
            If Not Me.ReloadSataeTimer Is Nothing Then Me.ReloadSataeTimer.Stop()
            LoadTabAdvSetting()
        End If
    End Sub

    Private Sub ReloadSataeTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ReloadSataeTimer.Tick
        Me.ReloadSataeTimer.Stop()
        LoadTabState()
    End Sub
    ''' <summary>
    ''' Ensures the one-second timer exists, rebuilds the list, then restarts the timer even when
    ''' reading the lines failed.
    ''' </summary>
    Private Sub LoadTabState()
        If ReloadSataeTimer Is Nothing Then
            Me.ReloadSataeTimer = New Timer
            Me.ReloadSataeTimer.Interval = 1000
            Me.ReloadSataeTimer.Enabled = True
        End If
        Try
            Me.ListView_LastSyncFile.Items.Clear()
            Dim lines As String() = PF.BookMarkSyncFolderState_RecentSyncFiles
            Dim i As Integer
            ' Reads at most five lines; a shorter array throws on the missing index, which the
            ' inner Catch swallows, so fewer rows are shown.
            For i = 0 To 4
                Try
                    Dim line As String = lines(i)
                    ' Each line must hold exactly three "|"-separated fields: a browser key, a
                    ' second value shown as is, and a third field; other lines are skipped.
                    Dim part() As String = line.Split("|"c)
                    If part.Length = 3 Then
                        Dim lvItem As New LidorSystems.IntegralUI.Lists.ListViewItem
                        Dim lvsi1 As New LidorSystems.IntegralUI.Lists.ListViewSubItem
                        ' Only the IE key is uppercased before comparing; an unmatched key leaves
                        ' the first cell empty.
                        If part(0).Trim.ToUpper = "IE_FAVORITES" Then
                            lvsi1.Text = Me.CheckBox_IE.Text
                        ElseIf part(0).Trim = "CHROME_BOOKMARK" Then
                            lvsi1.Text = Me.CheckBox_Chrome.Text
                        ElseIf part(0).Trim = "FF3_BOOKMARK" Then
                            lvsi1.Text = Me.CheckBox_FireFox.Text
                        End If
                        lvItem.SubItems.Add(lvsi1)
                        Dim lvsi2 As New LidorSystems.IntegralUI.Lists.ListViewSubItem
                        lvsi2.Text = part(1)
                        lvItem.SubItems.Add(lvsi2)
                        Dim lvsi3 As New LidorSystems.IntegralUI.Lists.ListViewSubItem
                        Try
                            ' The third field is decoded as Base64 UTF-8 text; if it is not valid
                            ' Base64 the raw text is shown.
                            lvsi3.Text = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(part(2)))
                        Catch ex As Exception
                            lvsi3.Text = part(2)
                        End Try
                        lvItem.SubItems.Add(lvsi3)
                        Me.ListView_LastSyncFile.Items.Add(lvItem)
                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
        Me.ReloadSataeTimer.Start()
    End Sub

    Private Sub CheckBox_Chrome_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox_Chrome.CheckedChanged
        ' Also fires when LoadTabAdvSetting changes a checkbox value, so loading the tab can
        ' enable Apply.
        Me.Button_Apply1.Enabled = True
    End Sub
    Private Sub CheckBox_FireFox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox_FireFox.CheckedChanged
        Me.Button_Apply1.Enabled = True
    End Sub

    Private Sub CheckBox_IE_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox_IE.CheckedChanged
        Me.Button_Apply1.Enabled = True
    End Sub
    ''' <summary>
    ''' Copies the three checkbox states into PF and raises the reload flag before the calls that
    ''' delete and rerun; errors from those calls are ignored, and Apply is disabled either way.
    ''' </summary>
    Private Sub Button_Apply1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Apply1.Click
        PF.Sync_SyncBookMark_Chrome = Me.CheckBox_Chrome.Checked
        PF.Sync_SyncBookMark_FireFox3 = Me.CheckBox_FireFox.Checked
        PF.Sync_SyncBookMark_IE = Me.CheckBox_IE.Checked
        PF.Backup_DBNeedReload = True
        Try
            PF.Backup_DeleteAll_Sync_AWO()
            PF.RunBackupService(True)
        Catch ex As Exception
        End Try
        Me.Button_Apply1.Enabled = False
    End Sub
    Private Sub LoadTabAdvSetting()
        ' Setting Checked raises CheckedChanged only when the value actually differs from the
        ' current state.
        Me.CheckBox_Chrome.Checked = PF.Sync_SyncBookMark_Chrome
        Me.CheckBox_FireFox.Checked = PF.Sync_SyncBookMark_FireFox3
        Me.CheckBox_IE.Checked = PF.Sync_SyncBookMark_IE

    End Sub
    ''' <summary>
    ''' Offset from the cursor to the form's top-left corner in screen coordinates, recorded on
    ''' mouse down.
    ''' </summary>
    Private m_o As Point
    ''' <summary>
    ''' Uses the offset last recorded by a press on the form or the title picture.
    ''' </summary>
    Private Sub Form2_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseMove
        ' With the left button held, the form goes to cursor plus offset: form at (100,50) and
        ' press at (130,60) give offset (-30,-10); cursor at (200,90) puts the form at (170,80).
        Try
            If e.Button = Windows.Forms.MouseButtons.Left Then
                Dim p As Point = Control.MousePosition
                p.Offset(m_o.X, m_o.Y)
                Location = p
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub Form2_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseDown
        ' A press on the form records the offset the same way as a press on the title picture.
        PictureBox_Title_MouseDown(sender, e)
    End Sub
    Private Sub PictureBox_Title_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_Title.MouseMove
        Try
            If e.Button = Windows.Forms.MouseButtons.Left Then
                Dim p As Point = Control.MousePosition
                p.Offset(m_o.X, m_o.Y)
                Location = p
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub PictureBox_Title_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_Title.MouseDown
        Try
            Me.m_o.X = Me.Location.X - Control.MousePosition.X
            Me.m_o.Y = Location.Y - Control.MousePosition.Y
        Catch ex As Exception
        End Try
    End Sub

    Private Sub _FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        Try
            ' The timer is stopped and disposed before the form is disposed.
            If Not Me.ReloadSataeTimer Is Nothing Then
                Me.ReloadSataeTimer.Stop()
                Me.ReloadSataeTimer.Dispose()
            End If
            Me.Dispose()
        Catch ex As Exception
        End Try
    End Sub
    Private Sub PictureBox_Close_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim FilePath As String = ""
        Dim PictureBox_Close As PictureBox = Nothing
        If File.Exists(FilePath) Then
            Dim img As Image = Image.FromFile(FilePath)
        End If
        Application.Exit()
    End Sub
    Private Sub PictureBox_Close_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim FilePath As String = ""
        Dim PictureBox_Close As PictureBox = Nothing
        If File.Exists(FilePath) Then
            Dim img As Image = Image.FromFile(FilePath)
        End If
    End Sub


#End Region


    ''' <summary>
    ''' Stops the timer, then restarts it whenever fetching info fails or no connection or token is
    ''' available, so it retries on each tick until info is obtained.
    ''' </summary>
    Private Sub AccountInfoTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles AccountInfoTimer.Tick
        Me.AccountInfoTimer.Stop()
        If SAPI Is Nothing Then SAPI = obsaZaDLL.ServerAPI.GetServerAPI(PF, "")
        If SAPI.IsConnected Then
            If Not SAPI.API_GetInfo Then AccountInfoTimer.Start()
        ElseIf PF.IsConnectionToWWW Then
            If SAPI.API_RequestToken_New("", True) Then
                If Not SAPI.API_GetInfo Then AccountInfoTimer.Start()
            Else
                AccountInfoTimer.Start()
            End If
        Else
            AccountInfoTimer.Start()
        End If
        ' -1 marks "not known"; both values must be found before the label is updated.
        Dim AccountFreeCapacity_MB As Long = -1
        Dim _MySyncFolderSize As Long = -1
        If SAPI.IsConnected Then
            ' userPInfo is read as ";"-separated "name:value" pairs; for
            ' "used:5;freecapacity:20480" the loop stops at freecapacity and yields 20480.
            Dim p_info() As String = SAPI.userPInfo.Split(";"c)
            Dim s As Integer
            Try
                For s = 0 To p_info.Length - 1
                    Dim _itemName As String = ""
                    _itemName = p_info(s).Split(":"c).GetValue(0)
                    Try
                        Select Case _itemName
                            Case "freecapacity"
                                Try
                                    ' A value that CLng cannot convert counts as 0.
                                    AccountFreeCapacity_MB = CLng((p_info(s).Split(":"c).GetValue(1)))
                                Catch ex As Exception
                                    AccountFreeCapacity_MB = 0
                                End Try
                                Exit For
                        End Select
                    Catch ex As Exception
                    End Try
                Next
            Catch ex As Exception
            End Try

            Dim strsyncfolderID As String = ""
            Try
                ' Looks up the folder named MySyncFolder under PF.FolderID_SyncFolder; a failed
                ' lookup leaves the ID empty, and the size sum is then skipped.
                If strsyncfolderID = "" Then strsyncfolderID = SAPI.API_Propfind(PF.FolderID_SyncFolder, "MySyncFolder", obsaZaDLL.ServerAPI.FItemType.Folder).FID
            Catch ex As Exception
            End Try
            Dim thistotalsize As New obsaZaDLL.ServerAPI.SumFolderSizeReturn
            Try
                If strsyncfolderID <> "" Then thistotalsize = SAPI.API_SumFolderSize(strsyncfolderID)
            Catch ex As Exception
            End Try

            ' The summed size is used only when the returned status is "0".
            If thistotalsize.status = "0" Then _MySyncFolderSize = thistotalsize.size
        End If
        If AccountFreeCapacity_MB >= 0 And _MySyncFolderSize >= 0 Then
            ' Capacity arrives in megabytes and is multiplied by 1024*1024 so both values go
            ' through SizeStrFromLength in the same unit as the folder size.
            Me.Label_Form_Info.Text = PF.GetWording("MySyncFolder_Status", True).Replace("%value1%", PF.SizeStrFromLength(_MySyncFolderSize)).Replace("%value2%", PF.SizeStrFromLength(AccountFreeCapacity_MB * 1024 * 1024))
        End If
        ' The threshold is 11*1024 = 11264 MB; a capacity still at -1 (not connected or not
        ' reported) is below it, so the button also shows then.
        If AccountFreeCapacity_MB < 11 * 1024 Then
            Me.Button_BuyNow.Visible = True
        Else
            Me.Button_BuyNow.Visible = False
        End If
    End Sub

    Private Sub Button_BuyNow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_BuyNow.Click
        Try
            System.Diagnostics.Process.Start(PF.GetWording("URL_Upgrade", True))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ListView_LastSyncFile_ColumnResized(ByVal sender As Object, ByVal e As LidorSystems.IntegralUI.ObjectEventArgs) Handles ListView_LastSyncFile.ColumnResized
        Try
            ' Column 2 takes the width left after columns 0 and 1 minus 6: width 500 with columns
            ' of 200 and 100 gives 194.
            If Me.ListView_LastSyncFile.Width > Me.ListView_LastSyncFile.Columns(0).Width + Me.ListView_LastSyncFile.Columns(1).Width + 6 Then
                Me.ListView_LastSyncFile.Columns(2).Width = Me.ListView_LastSyncFile.Width - Me.ListView_LastSyncFile.Columns(0).Width - Me.ListView_LastSyncFile.Columns(1).Width - 6
            Else
                Try
                    ' When columns 0 and 1 fill the view, they are reset to 246 and 105; with
                    ' width 600 column 2 then gets 600-246-105-6 = 243.
                    Me.ListView_LastSyncFile.Columns(0).Width = 244 + 2
                Catch ex As Exception
                End Try
                Try
                    Me.ListView_LastSyncFile.Columns(1).Width = 105
                Catch ex As Exception
                End Try
                Me.ListView_LastSyncFile.Columns(2).Width = Me.ListView_LastSyncFile.Width - Me.ListView_LastSyncFile.Columns(0).Width - Me.ListView_LastSyncFile.Columns(1).Width - 6
            End If
        Catch ex As Exception
        End Try
        'Hide the last column !
        Try
            ' A fourth column, if present, is kept at zero width; the Try covers the case where it
            ' does not exist.
            Me.ListView_LastSyncFile.Columns(3).Width = 0
        Catch ex As Exception
        End Try
    End Sub
End Class

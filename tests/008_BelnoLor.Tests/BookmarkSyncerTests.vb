Imports BelnoLor
Imports LidorSystems.IntegralUI

''' <summary>BookmarkSyncer: its start and settings window, on the values the engine writes.</summary>
Public Class BookmarkSyncerTests
    Inherits ProgramTests

    Public Sub New(ByVal service As StorageServiceFixture)
        MyBase.New(service)
        ' Signed in through MySyncFolder's wizard, which the bookmark syncer comes with.
        StoreCredentials(Seeded, "password1", "MySyncFolderSetting", "MySyncFolder")
    End Sub

    ''' <summary>Runs BookmarkSyncer from its start, working its window with steps.</summary>
    Private Sub RunBookmarkSyncer(ByVal ParamArray steps As Action(Of Form)())
        WindowDriver.RunLoader(AddressOf Program.Main, steps)
    End Sub

    Private Shared Function Rows(ByVal f As Form) As String()
        Return CType(WindowDriver.Find(f, "ListView_LastSyncFile"), Lists.ListView).Items.Cast(Of Lists.ListViewItem)().Select(Function(i) String.Join(" ", i.SubItems.Cast(Of Lists.ListViewSubItem)().Select(Function(s) s.Text))).ToArray()
    End Function

    Private Shared Function Device(ByVal name As String) As String
        Return Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(name))
    End Function

    ''' <summary>Selects the settings tab, as a click on it does.</summary>
    Private Shared Sub ShowSettings(ByVal f As Form)
        CType(WindowDriver.Find(f, "TabControl_BookmarkSyncer"), Containers.TabControl).SelectedPage = WindowDriver.Find(f, "TabPage_AdvSetting")
    End Sub

    Private Function Box(ByVal f As Form, ByVal name As String) As Controls.CheckBox
        Return WindowDriver.Find(f, name)
    End Function

    <Fact>
    Public Sub OpensOnTheFiveNewestBookmarksTheEngineRecordedAndRefreshesThemEverySecond()
        ' The engine's entries, newest first, written out of order as Mono may give them back.
        WriteUser("RecentSyncBookmark\Files", "5", "CHROME_BOOKMARK|2026/12/15 10:00|" & Device("Old"))
        WriteUser("RecentSyncBookmark\Files", "3", "FF3_BOOKMARK|2026/12/15 10:02|not base64")
        WriteUser("RecentSyncBookmark\Files", "1", "ie_favorites|2026/12/15 10:04|" & Device("Desk"))
        WriteUser("RecentSyncBookmark\Files", "0", "CHROME_BOOKMARK|2026/12/15 10:05|" & Device("Laptop"))
        WriteUser("RecentSyncBookmark\Files", "2", "not three parts")
        WriteUser("RecentSyncBookmark\Files", "4", "OTHER|2026/12/15 10:01|" & Device("Tablet"))
        Dim caption As String = "", status As Boolean, first As String() = Nothing, refreshed As Boolean
        Dim browsers As String() = {PF.GetWording("BookMarkSync_Sync_Chrome", True), PF.GetWording("BookMarkSync_Sync_IE", True), PF.GetWording("BookMarkSync_Sync_FireFox", True)}
        RunBookmarkSyncer(
            Sub(f)
                caption = f.Text
                status = CType(WindowDriver.Find(f, "TabControl_BookmarkSyncer"), Containers.TabControl).SelectedPage Is WindowDriver.Find(f, "TabPage_Status")
                first = Rows(f)
                WriteUser("RecentSyncBookmark\Files", "0", "FF3_BOOKMARK|2026/12/15 10:06|" & Device("Phone"))
                refreshed = Within(3, Function() Rows(f)(0) = browsers(2) & " 2026/12/15 10:06 Phone")
                f.Close()
            End Sub)
        Assert.Equal("BookmarkSyncer", caption)
        Assert.True(status)
        Assert.Equal({browsers(0) & " 2026/12/15 10:05 Laptop", browsers(1) & " 2026/12/15 10:04 Desk", browsers(2) & " 2026/12/15 10:02 not base64", " 2026/12/15 10:01 Tablet"}, first)
        Assert.True(refreshed)
    End Sub

    <Fact>
    Public Sub SettingsShowTheStoredBrowsersAndApplyStoresThemAndRestartsTheEngine()
        Installed()
        PF.Sync_SyncBookMark_Chrome = True
        WriteUser("ChangeSeq", "MySyncFolder", "12")
        Dim shown As Boolean() = Nothing, afterApply, afterTick As Boolean, stopped As Boolean
        RunBookmarkSyncer(
            Sub(f)
                ShowSettings(f)
                shown = {Box(f, "CheckBox_IE").Checked, Box(f, "CheckBox_Chrome").Checked, Box(f, "CheckBox_FireFox").Checked}
                ' The list is not refreshed while the settings are shown.
                WriteUser("RecentSyncBookmark\Files", "0", "CHROME_BOOKMARK|2026/12/15 10:05|" & Device("Laptop"))
                stopped = Not Within(2, Function() Rows(f).Length > 0)
                WindowDriver.Click(f, "Button_Apply1")
                afterApply = WindowDriver.Find(f, "Button_Apply1").Enabled
                Box(f, "CheckBox_IE").Checked = True
                afterTick = WindowDriver.Find(f, "Button_Apply1").Enabled
                Box(f, "CheckBox_Chrome").Checked = False
                WindowDriver.Click(f, "Button_Apply1")
                f.Close()
            End Sub)
        Assert.Equal({False, True, False}, shown)
        Assert.True(stopped)
        Assert.False(afterApply)
        Assert.True(afterTick)
        Assert.Equal({True, False, False}, {PF.Sync_SyncBookMark_IE, PF.Sync_SyncBookMark_Chrome, PF.Sync_SyncBookMark_FireFox3})
        Using rk As RegistryKey = Registry.CurrentUser.OpenSubKey(YoStore & "\" & Seeded & "\BackupSetting")
            Assert.Equal("1", rk.GetValue("DBNeedReload"))
        End Using
        Using rk As RegistryKey = Registry.CurrentUser.OpenSubKey(YoStore & "\" & Seeded & "\ChangeSeq")
            Assert.Equal("", rk.GetValue("MySyncFolder"))
        End Using
        Assert.True(Within(10, Function() Engines().Count > 0))
    End Sub

    <Fact>
    Public Sub TheEditionFileBesideTheProgramHidesChromeAndFirefox()
        Dim edition As String = IO.Path.Combine(IO.Path.GetDirectoryName(Application.ExecutablePath), "BRIVERIA.DAT")
        Dim visible As Boolean() = Nothing
        IO.File.WriteAllText(edition, "")
        Try
            RunBookmarkSyncer(
                Sub(f)
                    ShowSettings(f)
                    visible = {Box(f, "CheckBox_IE").Visible, Box(f, "CheckBox_Chrome").Visible, Box(f, "CheckBox_FireFox").Visible}
                    f.Close()
                End Sub)
        Finally
            IO.File.Delete(edition)
        End Try
        Assert.Equal({True, False, False}, visible)
    End Sub

    <Fact>
    Public Sub TheWindowDragsByItsTitleOrItsBackground()
        Dim moved As List(Of Point) = Nothing
        RunBookmarkSyncer(Sub(f) moved = DragByTitleAndBackground(f))
        Assert.Equal({New Point(200, 160), New Point(200, 160)}, moved)
    End Sub
End Class

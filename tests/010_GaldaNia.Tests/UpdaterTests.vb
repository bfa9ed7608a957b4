''' <summary>
''' The updater against the stand-in service's update feed, reached through the proxy settings the
''' updater reads, with an installed version in HKLM.
''' </summary>
Public Class UpdaterTests
    Inherits ProgramTests

    Private Const DownloadPage As String = "https://www.cloudsync.example/navigate/downloads/menu.jsp?menu=win&fud=1"
    Private Const Offer As String = "<item><title>AWS-Updater</title><link>http://127.0.0.1/BRIVERIAWebStorage.exe</link><guid>2.1.0.5</guid><description>&lt;oninstall cmd=""/S"" /&gt;</description></item>"
    Private ReadOnly Texts As New Resources.ResourceManager("GaldaNia.Resources", GetType(Global.GaldaNia.GaldaNia).Assembly)

    Public Sub New(ByVal service As StorageServiceFixture)
        MyBase.New(service)
        ' CheckUpdate leaves its response open, which holds one of the proxy's connections; the program
        ' asks once, but the tests ask many times in one process.
        Net.ServicePointManager.DefaultConnectionLimit = 100
        Installed()
        Using rk As RegistryKey = Registry.CurrentUser.CreateSubKey(YoStore)
            rk.SetValue("UseProxy", "Y")
            rk.SetValue("ProxyUrl", "127.0.0.1")
            rk.SetValue("ProxyPort", New Uri(service.URL).Port.ToString())
        End Using
        Feed(Offer)
    End Sub

    ''' <summary>Publishes a feed holding the items given, and records the version installed.</summary>
    Private Sub Feed(ByVal items As String, Optional ByVal installedVersion As String = "2.0.0.1")
        IO.File.WriteAllText(IO.Path.Combine(Service.Data, "update.xml"), "<rss version=""2.0""><channel><title>Updates</title>" & items & "</channel></rss>")
        Using rk As RegistryKey = Registry.LocalMachine.CreateSubKey(YoStore)
            rk.SetValue("Version", installedVersion)
        End Using
    End Sub

    Private Shared Sub RunUpdater(ByVal ParamArray steps As Action(Of Form)())
        WindowDriver.RunLoader(Sub() Call New Global.GaldaNia.GaldaNia().Show(), steps)
    End Sub

    <Fact>
    Public Sub WithoutANewerVersionItEndsWithoutAWindow()
        Feed(Offer, "2.1.0.5")
        RunUpdater()
    End Sub

    <Fact>
    Public Sub DownloadNowOpensTheDownloadsPageAtTheBottomRightOfTheScreen()
        WindowDriver.LinkBrowser(DownloadPage)
        Dim shown As String() = Nothing
        Dim corner As Point
        RunUpdater(Sub(f)
                       shown = {f.Text, WindowDriver.Find(f, "Label_Msg").Text, WindowDriver.Find(f, "Button_OK").Text, WindowDriver.Find(f, "Button_Cancel").Text}
                       corner = New Point(f.Right, f.Bottom)
                       WindowDriver.Click(f, "Button_OK")
                   End Sub)
        Assert.Equal({Texts.GetString("Updater_msg_title_US"),
                      Texts.GetString("Updater_msg_US") & vbCrLf & Texts.GetString("Updater_msg_version_US").Replace("%value%", "2.1.0.5") & vbCrLf & vbCrLf & Texts.GetString("Updater_Sync_msg_US"),
                      Texts.GetString("Update_btn_download_now_US"), Texts.GetString("Update_btn_remind_later_US")}, shown)
        Dim area As Rectangle = Screen.PrimaryScreen.WorkingArea
        Assert.Equal(New Point(area.Width, area.Height), corner)
        Assert.True(WindowDriver.WasStarted(StartedLog, "browser " & DownloadPage))
    End Sub

    ''' <summary>A language with no texts of its own takes those of the browser's language.</summary>
    <Fact>
    Public Sub RemindMeLaterEndsWithoutOpeningThePage()
        Using rk As RegistryKey = Registry.CurrentUser.CreateSubKey(YoStore)
            rk.SetValue("UserLanguage", "de_DE")
        End Using
        Dim later As String = ""
        RunUpdater(Sub(f)
                       later = WindowDriver.Find(f, "Button_Cancel").Text
                       WindowDriver.Click(f, "Button_Cancel")
                   End Sub)
        Assert.Equal(Texts.GetString("Update_btn_remind_later_US"), later)
        Assert.False(IO.File.Exists(StartedLog))
    End Sub

    ''' <summary>
    ''' Two copies run under the name the installer ends the updater by: this test process holds
    ''' GaldaNia.exe, which Mono's process list shows as a running copy of that name.
    ''' </summary>
    <Fact>
    Public Sub ASecondCopyEndsAtOnceWhileTheFirstShowsTheUpdate()
        Dim exe As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BriveriaWSUpdater.exe")
        IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GaldaNia.exe"), exe, True)
        Dim first As Process = Process.Start(New ProcessStartInfo("mono", """" & exe & """") With {.UseShellExecute = False})
        Try
            Assert.True(Within(20, Function() PublicFunction.FindProcesses("BriveriaWSUpdater").Count = 1))
            Threading.Thread.Sleep(5000)
            Dim second As Process = Process.Start(New ProcessStartInfo("mono", """" & exe & """") With {.UseShellExecute = False})
            Assert.True(second.WaitForExit(20000))
            Assert.False(first.HasExited)
        Finally
            If Not first.HasExited Then first.Kill()
        End Try
    End Sub

    ''' <summary>CheckUpdate offers an update only for an aws-updater item with a link, a guid and a description that reads as XML.</summary>
    <Fact>
    Public Sub TheFeedOffersAnUpdateOnlyInACompleteItem()
        For Each item As String In {"<item><title>update-unzip</title><link>http://127.0.0.1/u.zip</link><guid>2.1.0.5</guid><description /></item>",
                                    Offer.Replace("<guid>2.1.0.5</guid>", ""),
                                    Offer.Replace("<link>http://127.0.0.1/BRIVERIAWebStorage.exe</link>", ""),
                                    Offer.Replace("&lt;oninstall", "&lt;oninstall &lt;")}
            Feed(item)
            Assert.False(New Global.GaldaNia.UpdateClass().CheckUpdate(), item)
        Next
        Feed(Offer)
        Dim check As New Global.GaldaNia.UpdateClass
        Assert.True(check.CheckUpdate())
        Assert.Equal({"http://127.0.0.1/BRIVERIAWebStorage.exe", "2.1.0.5"}, {check.UpdateDownloadUrl, check.UpdateDownloadVersion})
    End Sub

    ''' <summary>Also removes the installed version and the feed.</summary>
    Public Overrides Sub Dispose()
        MyBase.Dispose()
        Using rk As RegistryKey = Registry.LocalMachine.CreateSubKey(YoStore)
            rk.DeleteValue("Version", False)
        End Using
        IO.File.Delete(IO.Path.Combine(Service.Data, "update.xml"))
    End Sub
End Class

Imports CyleZa

''' <summary>Mobile App: its start and wizard against the stand-in storage service.</summary>
Public Class MobileAppTests
    Inherits ProgramTests

    Private Const AppStore As String = "http://itunes.apple.com/us/app/briveria-webstorage/id390124521?mt=8"
    Private Const Market As String = "https://market.android.com/details?id=com.obsaza.asuswebstorage"

    Public Sub New(ByVal service As StorageServiceFixture)
        MyBase.New(service)
    End Sub

    ''' <summary>Runs Mobile App from its start, working its window with steps.</summary>
    Private Sub RunMobileApp(ByVal ParamArray steps As Action(Of Form)())
        WindowDriver.RunLoader(AddressOf Program.Main, steps)
    End Sub

    ''' <summary>The title of the wizard's page, read as the last step, which then closes the wizard.</summary>
    Private Function PageThenClose(ByVal f As Form) As String
        PageThenClose = WindowDriver.Find(f, "Label_Title").Text
        f.Close()
    End Function

    <Fact>
    Public Sub FirstRunSignsInThenShowsTheAppLinks()
        Dim unverified As String = "unverified." & Guid.NewGuid().ToString("N").Substring(0, 8) & "@example.com"
        Assert.True(ServerAPI.GetServerAPI(PF).NewRegister(unverified, "password1", "Test"))
        Dim seen As New List(Of String)
        Dim intro As String = "", page As String = ""
        RunMobileApp(
            Sub(f)
                intro = WindowDriver.Find(f, "Label_Title").Text
                WindowDriver.Click(f, "PictureBox_Next")
            End Sub,
            Sub(f) SignIn(f, Seeded, "wrong password"),
            Sub(f) seen.Add(WindowDriver.Answer(f)),
            Sub(f) SignIn(f, unverified, "password1"),
            Sub(dialog) dialog.CancelButton.PerformClick(),
            Sub(f) SignIn(f, Seeded, "password1"),
            Sub(f) page = PageThenClose(f))
        Assert.Equal(PF.GetWording("Mobileapp_guide_step1_title", True), intro)
        Assert.Equal({PF.GetWording("FormLogin_Label_Loginfail", True)}, seen)
        Assert.Equal(PF.GetWording("Mobileapp_guide_step2_title", True), page)
        Assert.True(PF.CheckFunctionWizardHadRun("MobileappSetting", "Mobileapp"))
        Assert.Equal(Seeded, PF.GetUID)
    End Sub

    <Fact>
    Public Sub RegisteringRefusesATakenIdThenWaitsForTheVerificationMail()
        Dim id As String = "new." & Guid.NewGuid().ToString("N").Substring(0, 8) & "@example.com"
        Dim seen As New List(Of String)
        Dim page As String = ""
        RunMobileApp(
            Sub(f) WindowDriver.Click(f, "PictureBox_Next"),
            Sub(f) Register(f, Seeded, "password1", "password1"),
            Sub(f) seen.Add(WindowDriver.Answer(f)),
            Sub(f) Register(f, id, "password1", "password1"),
            Sub(dialog) VerifyAfterAWhile(dialog, Service, id),
            Sub(f) page = PageThenClose(f))
        Assert.Equal({PF.GetWording("dialog_common_ID_repeat", True)}, seen)
        Assert.Equal(PF.GetWording("Mobileapp_guide_step2_title", True), page)
        Assert.Equal(id, PF.GetUID)
        Assert.True(PF.CheckFunctionWizardHadRun("MobileappSetting", "Mobileapp"))
    End Sub

    <Fact>
    Public Sub LaterRunsOpenOnTheAppLinks()
        PF.SetFunctionWizardHadRun("MobileappSetting", "Mobileapp", "")
        Dim page As String = "", nextShown As Boolean = True
        RunMobileApp(
            Sub(f)
                nextShown = WindowDriver.Find(f, "PictureBox_Next").Visible
                page = PageThenClose(f)
            End Sub)
        Assert.Equal(PF.GetWording("Mobileapp_guide_step2_title", True), page)
        Assert.False(nextShown)
    End Sub

    <Fact>
    Public Sub TheAppLinksOpenTheStoresInTheBrowser()
        WindowDriver.LinkBrowser(AppStore, Market)
        PF.SetFunctionWizardHadRun("MobileappSetting", "Mobileapp", "")
        RunMobileApp(
            Sub(f)
                Dim apple As LinkLabel = WindowDriver.Find(f, "Label_Apple_title")
                WindowDriver.Raise(apple, "OnLinkClicked", New LinkLabelLinkClickedEventArgs(apple.Links(0)))
                WindowDriver.Click(f, "Label_Android_title")
                f.Close()
            End Sub)
        Assert.True(WindowDriver.WasStarted(StartedLog, "browser " & AppStore))
        Assert.True(WindowDriver.WasStarted(StartedLog, "browser " & Market))
    End Sub

    <Fact>
    Public Sub TheWizardIsDraggedByItsTitleOrItsBackground()
        Dim moved As List(Of Point) = Nothing
        RunMobileApp(Sub(f) moved = DragByTitleAndBackground(f))
        Assert.Equal({New Point(200, 160), New Point(200, 160)}, moved)
    End Sub

End Class

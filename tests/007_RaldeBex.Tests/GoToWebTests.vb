Imports RaldeBex

''' <summary>GoToWeb: its loader and wizard against the stand-in storage service.</summary>
Public Class GoToWebTests
    Inherits ProgramTests

    Public Sub New(ByVal service As StorageServiceFixture)
        MyBase.New(service)
    End Sub

    ''' <summary>The wizard as GoToWebLoader makes it on a first run.</summary>
    Private Function NewWizard() As GoToWebWizard
        PF.NowWorkingAP_ForResx = "GoToWeb"
        PF.CreateUserRegSetting("GoToWebSetting")
        Return New GoToWebWizard With {.PF = PF, .SAPI = ServerAPI.GetServerAPI(PF)}
    End Function

    ''' <summary>
    ''' Runs GoToWeb as its shortcut does and returns the user named in the address it opens, ""
    ''' when it opens none. Mono 6.8 hands no address to a browser, but its process trace names the
    ''' one it was asked to open. The wizard would keep the program open, so a run must end.
    ''' </summary>
    Private Shared Function RunGoToWeb() As String
        ' Mono writes registry changes to disk a few seconds late unless they are flushed.
        For Each key As String In {YoStore, YoStore & "\GoToWebSetting"}
            Using rk As RegistryKey = Registry.CurrentUser.CreateSubKey(key)
                rk.Flush()
            End Using
        Next
        Dim psi As New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RaldeBex.exe") & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        psi.EnvironmentVariables("MONO_LOG_LEVEL") = "debug"
        psi.EnvironmentVariables("MONO_LOG_MASK") = "io-layer-process"
        Using p As Process = Process.Start(psi)
            Dim out As Threading.Tasks.Task(Of String) = p.StandardOutput.ReadToEndAsync()
            p.StandardError.ReadToEndAsync()
            If Not p.WaitForExit(30000) Then p.Kill() : Assert.Fail("GoToWeb stayed open")
            Dim prefix As String = "Couldn't find executable " & PublicFunction.GetPF(200809170900).GetWording("URL_BriveriaWebStroage", True)
            Dim line As String = out.Result.Split(vbLf).FirstOrDefault(Function(l) l.Contains(prefix))
            If line Is Nothing Then Return ""
            Dim auth As String = Web.HttpUtility.UrlDecode(line.Substring(line.IndexOf(prefix) + prefix.Length).Trim())
            Return New CRijndael().StringDecrypt(auth, "").Split(vbLf)(0)
        End Using
    End Function

    <Fact>
    Public Sub FirstRunSignsInAndSetsTheFirstRunFlag()
        Dim seen As New List(Of String)
        Dim result As DialogResult
        Using ui As New WindowDriver(
            Sub(f) WindowDriver.Click(f, "PictureBox_Next"),
            Sub(f) SignIn(f, Seeded, "wrong password"),
            Sub(f) seen.Add(WindowDriver.Answer(f)),
            Sub(f) SignIn(f, Seeded, "password1"))
            result = NewWizard().ShowDialog()
            ui.AssertDone()
        End Using
        Assert.Equal(DialogResult.OK, result)
        Assert.Equal({PF.GetWording("FormLogin_Label_Loginfail", True)}, seen)
        Assert.True(PF.CheckFunctionWizardHadRun("GoToWebSetting", "GoToWeb"))
        Assert.Equal(Seeded, PF.GetUID)
    End Sub

    <Fact>
    Public Sub SignInAnswersEachRefusalAsTheLoginCodeSays()
        Dim unverified As String = "unverified." & Guid.NewGuid().ToString("N").Substring(0, 8) & "@example.com"
        Assert.True(ServerAPI.GetServerAPI(PF).NewRegister(unverified, "password1", "Test"))
        Dim seen As New List(Of String), codeAsked As New List(Of Boolean)
        Dim result As DialogResult
        Try
            Using ui As New WindowDriver(New Action(Of Form)() {
                Sub(f) WindowDriver.Click(f, "PictureBox_Next"),
                Sub(f) SignIn(f, unverified, "password1"),
                Sub(dialog) dialog.CancelButton.PerformClick()}.Concat(NoServiceThenCodeSteps(Service, seen, codeAsked)).ToArray())
                result = NewWizard().ShowDialog()
                ui.AssertDone()
            End Using
        Finally
            Service.SetCode("")
        End Try
        Assert.Equal({True}, codeAsked)
        Assert.Equal({PF.GetWording("Msg_NotConnection", True), PF.GetWording("otp.authfail", True)}, seen)
        Assert.Equal(DialogResult.OK, result)
        Assert.Equal(Seeded, PF.GetUID)
    End Sub

    <Fact>
    Public Sub RegisteringChecksTheFieldsThenTheServiceAndTheVerificationMail()
        Dim id As String = "new." & Guid.NewGuid().ToString("N").Substring(0, 8) & "@example.com"
        Dim seen As New List(Of String)
        Dim result As DialogResult
        Using ui As New WindowDriver(
            Sub(f) WindowDriver.Click(f, "PictureBox_Next"),
            Sub(f) Register(f, "a@example.com", "short", "other"),
            Sub(f) seen.Add(WindowDriver.Answer(f)),
            Sub(f) Register(f, Seeded, "password1", "password1"),
            Sub(f) seen.Add(WindowDriver.Answer(f)),
            Sub(f) Register(f, id, "password1", "password1"),
            Sub(dialog) VerifyAfterAWhile(dialog, Service, id))
            result = NewWizard().ShowDialog()
            ui.AssertDone()
        End Using
        Assert.Equal({PF.GetWording("FormSetAccountInfo_emailMsg", True) & vbCrLf & PF.GetWording("FormSetAccountInfo_Label_Help7", True) & vbCrLf & PF.GetWording("FormSetAccountInfo_pwdMsg", True),
                      PF.GetWording("dialog_common_ID_repeat", True)}, seen)
        Assert.Equal(DialogResult.OK, result)
        Assert.Equal(id, PF.GetUID)
        Assert.True(PF.CheckFunctionWizardHadRun("GoToWebSetting", "GoToWeb"))
    End Sub

    <Fact>
    Public Sub LaterRunsOpenTheWebStorageAtOnce()
        Dim SAPI As ServerAPI = ServerAPI.GetServerAPI(PF)
        SAPI.NowUserID = Seeded
        SAPI.NowUserPassword = "password1"
        Assert.Equal("0", SAPI.API_RequestToken_New("", True))
        PF.SetFunctionWizardHadRun("GoToWebSetting", "GoToWeb", "")
        Assert.Equal(Seeded, RunGoToWeb())

        ' A stored user without a password ends the program before the wizard.
        Registry.CurrentUser.DeleteSubKeyTree(YoStore & "\GoToWebSetting")
        Registry.CurrentUser.OpenSubKey(YoStore, True).DeleteValue("USERPASSWORD")
        Assert.Equal("", RunGoToWeb())
    End Sub

    <Fact>
    Public Sub TheWizardIsDraggedByItsTitleOrItsBackground()
        Dim moved As List(Of Point) = Nothing
        Using ui As New WindowDriver(Sub(f) moved = DragByTitleAndBackground(f))
            NewWizard().ShowDialog()
            ui.AssertDone()
        End Using
        Assert.Equal({New Point(200, 160), New Point(200, 160)}, moved)
    End Sub

End Class

Imports IxviTo

''' <summary>Drive: its loader and wizard against the stand-in storage service.</summary>
Public Class DriveTests
    Inherits ProgramTests

    Public Sub New(ByVal service As StorageServiceFixture)
        MyBase.New(service)
    End Sub

    ''' <summary>Runs Drive from its start, working its windows with steps; returns whether it started the storage program.</summary>
    Private Function RunDrive(ByVal ParamArray steps As Action(Of Form)()) As Boolean
        WindowDriver.RunLoader(Sub() Call New DriveLoader().Show(), steps)
        Return WindowDriver.WasStarted(StartedLog, "BriveriaWSPanel")
    End Function

    Private Overloads Sub StoreCredentials(ByVal id As String, ByVal pwd As String)
        StoreCredentials(id, pwd, "DriveSetting", "Drive")
    End Sub

    <Fact>
    Public Sub FirstRunSignsInThenStartsTheStorageProgram()
        Dim unverified As String = "unverified." & Guid.NewGuid().ToString("N").Substring(0, 8) & "@example.com"
        Assert.True(ServerAPI.GetServerAPI(PF).NewRegister(unverified, "password1", "Test"))
        Dim seen As New List(Of String)
        Dim intro As String = ""
        Assert.True(RunDrive(
            Sub(f)
                intro = WindowDriver.Find(f, "Label_Title").Text
                WindowDriver.Click(f, "PictureBox_Next")
            End Sub,
            Sub(f) SignIn(f, Seeded, "wrong password"),
            Sub(f) seen.Add(WindowDriver.Answer(f)),
            Sub(f) SignIn(f, unverified, "password1"),
            Sub(dialog) dialog.CancelButton.PerformClick(),
            Sub(f) SignIn(f, Seeded, "password1")))
        Assert.Equal("Drive", intro)
        Assert.Equal({PF.GetWording("FormLogin_Label_Loginfail", True)}, seen)
        Assert.True(PF.CheckFunctionWizardHadRun("DriveSetting", "Drive"))
        Assert.Equal(Seeded, PF.GetUID)
        Assert.NotEqual("", PF.Drive_MySyncFolder_ID)
    End Sub

    <Fact>
    Public Sub SignInTakesTheLoginCodeTypedInItsBox()
        Dim seen As New List(Of String), codeAsked As New List(Of Boolean)
        Try
            Assert.True(RunDrive(New Action(Of Form)() {Sub(f) WindowDriver.Click(f, "PictureBox_Next")}.Concat(NoServiceThenCodeSteps(Service, seen, codeAsked)).ToArray()))
        Finally
            Service.SetCode("")
        End Try
        Assert.Equal({True}, codeAsked)
        Assert.Equal({PF.GetWording("Msg_NotConnection", True), PF.GetWording("otp.authfail", True)}, seen)
        Assert.Equal(Seeded, PF.GetUID)
    End Sub

    <Fact>
    Public Sub RegisteringChecksTheFieldsThenTheVerificationMail()
        Dim id As String = "new." & Guid.NewGuid().ToString("N").Substring(0, 8) & "@example.com"
        Dim seen As New List(Of String)
        Assert.True(RunDrive(
            Sub(f) WindowDriver.Click(f, "PictureBox_Next"),
            Sub(f) Register(f, "a@example", "short", "other"),
            Sub(f) seen.Add(WindowDriver.Answer(f)),
            Sub(f) Register(f, id, "password1", "password1"),
            Sub(dialog) VerifyAfterAWhile(dialog, Service, id)))
        Assert.Equal({PF.GetWording("FormSetAccountInfo_emailMsg", True) & vbCrLf & PF.GetWording("FormSetAccountInfo_Label_Help7", True) & vbCrLf & PF.GetWording("FormSetAccountInfo_pwdMsg", True)}, seen)
        Assert.Equal(id, PF.GetUID)
        Assert.True(PF.CheckFunctionWizardHadRun("DriveSetting", "Drive"))
    End Sub

    <Fact>
    Public Sub UsingItWithoutRegisteringNeedsTheAutoAccountToConnect()
        StoreCredentials("@@machine", "secret")
        Dim offered As Boolean
        Dim seen As New List(Of String)
        Dim stayed As Boolean
        Assert.False(RunDrive(
            Sub(f)
                offered = WindowDriver.Find(f, "CheckBox_JustUseIt").Visible
                CType(WindowDriver.Find(f, "CheckBox_JustUseIt"), CheckBox).Checked = True
                CType(WindowDriver.Find(f, "CheckBox_TermsOfUse"), CheckBox).Checked = True
                WindowDriver.Click(f, "PictureBox_Next")
            End Sub,
            Sub(f) seen.Add(WindowDriver.Answer(f)),
            Sub(f)
                stayed = TypeOf f Is DriveWizard
                f.Close()
            End Sub))
        Assert.True(offered)
        Assert.Equal({PF.GetWording("Msg_NotConnection", True)}, seen)
        Assert.True(stayed)
        Assert.NotEqual("", PF.JustUseItUSERID)
    End Sub

    <Fact>
    Public Sub LaterRunsStartTheStorageProgramOrReturnToTheWizard()
        StoreCredentials(Seeded, "password1")
        Assert.True(RunDrive())

        ' No stored user goes back to the wizard's sign-in page, which offers the auto account.
        Registry.CurrentUser.OpenSubKey(YoStore, True).DeleteValue("USERID")
        Registry.CurrentUser.OpenSubKey(YoStore, True).DeleteValue("USERPASSWORD")
        IO.File.Delete(StartedLog)
        Dim page As String = ""
        Dim offered As Boolean
        Assert.True(RunDrive(
            Sub(f)
                page = WindowDriver.Find(f, "Label_Title").Text
                offered = WindowDriver.Find(f, "CheckBox_JustUseIt").Visible
                CType(WindowDriver.Find(f, "RadioButton_HadAccount"), RadioButton).Checked = True
                SignIn(f, Seeded, "password1")
            End Sub))
        Assert.Equal(PF.GetWording("Guide_stepLogin_title", True), page)
        Assert.True(offered)
    End Sub

    <Fact>
    Public Sub TheLoaderEndsAtOnceWithoutAPasswordOrWithoutCredentialsBesideTheBackupProgram()
        StoreCredentials(Seeded, "")
        Assert.False(RunDrive())

        Dim backupProgram As String = IO.Path.Combine(PF.WorkFolder, "ASUSWSSCBackup.exe")
        Registry.CurrentUser.OpenSubKey(YoStore, True).DeleteValue("USERID")
        IO.File.WriteAllText(backupProgram, "")
        Try
            Assert.False(RunDrive())
        Finally
            IO.File.Delete(backupProgram)
        End Try
    End Sub

    <Fact>
    Public Sub TheWizardIsDraggedByItsTitleOrItsBackground()
        Dim moved As List(Of Point) = Nothing
        RunDrive(Sub(f) moved = DragByTitleAndBackground(f))
        Assert.Equal({New Point(200, 160), New Point(200, 160)}, moved)
    End Sub

End Class

Imports BriviNia

''' <summary>Calendar: its loader and wizard against the stand-in storage service.</summary>
Public Class CalendarTests
    Inherits ProgramTests

    Public Sub New(ByVal service As StorageServiceFixture)
        MyBase.New(service)
    End Sub

    ''' <summary>
    ''' Runs Calendar from its start, working its windows with steps; returns whether it started
    ''' the Calendar program. My.Application.Info names the program after the entry assembly, here
    ''' the test runner, so the loader's thread points it at Calendar's own first.
    ''' </summary>
    Private Function RunCalendar(ByVal ParamArray steps As Action(Of Form)()) As Boolean
        WindowDriver.RunLoader(
            Sub()
                Dim calendar As Reflection.Assembly = GetType(CalendarLoader).Assembly
                Dim app As Object = calendar.GetType("BriviNia.My.MyProject").GetProperty("Application", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
                GetType(ApplicationServices.ApplicationBase).GetField("m_AssemblyInfo", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(app, New ApplicationServices.AssemblyInfo(calendar))
                Call New CalendarLoader().Show()
            End Sub, steps)
        Return WindowDriver.WasStarted(StartedLog, "BriviNia_O")
    End Function

    <Fact>
    Public Sub FirstRunSignsInThenStartsTheCalendarProgram()
        Dim seen As New List(Of String)
        Dim intro As String = ""
        Assert.True(RunCalendar(
            Sub(f)
                intro = WindowDriver.Find(f, "Label_Title").Text
                WindowDriver.Click(f, "PictureBox_Next")
            End Sub,
            Sub(f) SignIn(f, Seeded, "wrong password"),
            Sub(f) seen.Add(WindowDriver.Answer(f)),
            Sub(f) SignIn(f, Seeded, "password1")))
        Assert.Equal("Calendar", intro)
        Assert.Equal({PF.GetWording("FormLogin_Label_Loginfail", True)}, seen)
        Assert.True(PF.CheckFunctionWizardHadRun("CalendarSetting", "Calendar"))
        Assert.Equal(Seeded, PF.GetUID)
    End Sub

    <Fact>
    Public Sub RegisteringRefusesATakenIdThenWaitsForTheVerificationMail()
        Dim id As String = "new." & Guid.NewGuid().ToString("N").Substring(0, 8) & "@example.com"
        Dim seen As New List(Of String)
        Assert.True(RunCalendar(
            Sub(f) WindowDriver.Click(f, "PictureBox_Next"),
            Sub(f) Register(f, Seeded, "password1", "password1"),
            Sub(f) seen.Add(WindowDriver.Answer(f)),
            Sub(f) Register(f, id, "password1", "password1"),
            Sub(dialog) VerifyAfterAWhile(dialog, Service, id)))
        Assert.Equal({PF.GetWording("dialog_common_ID_repeat", True)}, seen)
        Assert.Equal(id, PF.GetUID)
        Assert.True(PF.CheckFunctionWizardHadRun("CalendarSetting", "Calendar"))
    End Sub

    <Fact>
    Public Sub ClosingTheWizardStartsNothingAndKeepsItForTheNextRun()
        Assert.False(RunCalendar(Sub(f) WindowDriver.Click(f, "PictureBox_Close")))
        Assert.False(PF.CheckFunctionWizardHadRun("CalendarSetting", "Calendar"))
    End Sub

    <Fact>
    Public Sub LaterRunsStartTheCalendarProgramAtOnce()
        PF.SetFunctionWizardHadRun("CalendarSetting", "Calendar", "")
        Assert.True(RunCalendar())
    End Sub

    <Fact>
    Public Sub AStoredUserWithoutAPasswordEndsAtOnce()
        Dim C As New CRijndael
        PF.USERID = "Encrypt:" & C.StringEncrypt(C.StringEncrypt(Seeded, ""), PF.GetPC_ID())
        Assert.False(RunCalendar())
    End Sub

    <Fact>
    Public Sub TheWizardIsDraggedByItsTitleOrItsBackground()
        Dim moved As List(Of Point) = Nothing
        RunCalendar(Sub(f) moved = DragByTitleAndBackground(f))
        Assert.Equal({New Point(200, 160), New Point(200, 160)}, moved)
    End Sub

End Class

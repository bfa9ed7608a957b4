Imports System.Windows.Forms
Imports Microsoft.Win32
Imports obsaZaDLL

''' <summary>The stand-in storage service, started for the tests with one verified account.</summary>
Public Class StorageServiceFixture
    Implements IDisposable

    Public Const Seeded As String = "seeded@example.com"
    Public ReadOnly Data As String = IO.Path.Combine(IO.Path.GetTempPath(), "storage-service-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly URL As String
    Private ReadOnly Output As New List(Of String)
    Private ReadOnly Server As Diagnostics.Process

    Public Sub New()
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        URL = "http://127.0.0.1:" & port
        Server = New Diagnostics.Process With {.StartInfo = New Diagnostics.ProcessStartInfo("mono",
            """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "StorageService.exe") & """ """ & Data & """ --port " & port & " --account " & Seeded & ":password1") With {
            .UseShellExecute = False, .RedirectStandardOutput = True}}
        AddHandler Server.OutputDataReceived, Sub(s, e)
                                                  SyncLock Output
                                                      If e.Data IsNot Nothing Then Output.Add(e.Data)
                                                  End SyncLock
                                              End Sub
        Server.Start()
        Server.BeginOutputReadLine()
        WaitFor(Function(line) line.Contains("listening"))
    End Sub

    ''' <summary>The first line the service has printed that matches, waiting for it up to 20 s.</summary>
    Public Function WaitFor(ByVal match As Func(Of String, Boolean)) As String
        For i As Integer = 1 To 200
            SyncLock Output
                Dim line As String = Output.FirstOrDefault(match)
                If line IsNot Nothing Then Output.Remove(line) : Return line
            End SyncLock
            Threading.Thread.Sleep(100)
        Next
        Throw New TimeoutException("the storage service printed no such line")
    End Function

    ''' <summary>Opens the link of the next verification mail to id, as its reader would.</summary>
    Public Sub OpenVerificationMail(ByVal id As String)
        Dim line As String = WaitFor(Function(l) l.StartsWith("Mail to " & id & ":"))
        Dim link As String = line.Split(" "c).First(Function(w) w.StartsWith("http://"))
        Using wc As New Net.WebClient
            Assert.Contains("verified", wc.DownloadString(link))
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
        Server.WaitForExit()
        IO.Directory.Delete(Data, True)
    End Sub
End Class

''' <summary>ServerAPI as the wizards use it, against the stand-in storage service.</summary>
Public Class ServerAPITests
    Implements IClassFixture(Of StorageServiceFixture), IDisposable

    Private Const YoStore As String = "SOFTWARE\OBSAZA\OmniStore\YoStore"
    Private ReadOnly PF As PublicFunction = PublicFunction.GetPF(200809170900, False)
    Private ReadOnly Service As StorageServiceFixture

    Public Sub New(ByVal service As StorageServiceFixture)
        Me.Service = service
        Registry.CurrentUser.DeleteSubKeyTree(YoStore, False)
        SetPortal(service.URL)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.CurrentUser.DeleteSubKeyTree(YoStore, False)
    End Sub

    Private Shared Sub SetPortal(ByVal url As String)
        Using rk As RegistryKey = Registry.CurrentUser.CreateSubKey(YoStore)
            rk.SetValue("servicePortalURL", url)
        End Using
    End Sub

    ''' <summary>The wizards' Login: release, set the credentials, request a token.</summary>
    Private Function Login(ByVal SAPI As ServerAPI, ByVal id As String, ByVal pwd As String, Optional ByVal interactive As Boolean = True) As String
        If SAPI.IsConnected Then SAPI.API_ReleaseToken()
        SAPI.NowUserID = id
        SAPI.NowUserPassword = pwd
        Return SAPI.API_RequestToken_New("", interactive)
    End Function

    <Fact>
    Public Sub SignInStoresTheCredentialsTheProgramsReadOnTheirNextStart()
        Dim SAPI As ServerAPI = ServerAPI.GetServerAPI(PF, "")
        Assert.False(SAPI.IsConnected)

        Assert.Equal("0", Login(SAPI, StorageServiceFixture.Seeded, "password1"))
        Assert.True(SAPI.IsConnected)
        Assert.False(SAPI.RequestTokenServerError)
        Assert.Equal("capacity:5120;freecapacity:5120;expire:" & Today.AddYears(1).ToString("yyyy/MM/dd"), SAPI.userPInfo)
        Assert.Equal("Free", SAPI.Package_display)
        Assert.Equal(1, SAPI.Backup_MaxBackupPC)
        Assert.Equal(StorageServiceFixture.Seeded, PublicFunction.GetPF("200809170900", False).GetUID)
        Assert.False(PF.userPassword_Is_Null)

        SAPI.API_ReleaseToken()
        Assert.False(SAPI.IsConnected)
    End Sub

    <Fact>
    Public Sub RefusedUnreachableAndThrowAwaySignInsStoreNothing()
        Dim SAPI As ServerAPI = ServerAPI.GetServerAPI(PF, "")
        Assert.Equal("2", Login(SAPI, StorageServiceFixture.Seeded, "wrong password"))
        Assert.False(SAPI.IsConnected)
        Assert.False(SAPI.RequestTokenServerError)
        Assert.Equal("", SAPI.userPInfo)

        ' 006's auto-account check signs in on a SAPI of its own and keeps the user's credentials.
        Assert.Equal("0", Login(SAPI, StorageServiceFixture.Seeded, "password1", False))
        Assert.True(SAPI.IsConnected)
        Assert.Contains("freecapacity:", SAPI.userPInfo)
        Assert.True(PF.USERID_Is_Null)

        SetPortal("http://127.0.0.1:1")
        Assert.Equal("999", Login(SAPI, StorageServiceFixture.Seeded, "password1"))
        Assert.True(SAPI.RequestTokenServerError)
        Assert.False(SAPI.IsConnected)
        Assert.True(PF.USERID_Is_Null)
    End Sub

    <Fact>
    Public Sub RegistrationNeedsTheVerificationMailBeforeSignIn()
        Dim id As String = "new." & Guid.NewGuid().ToString("N").Substring(0, 8) & "@example.com"
        Dim SAPI As ServerAPI = ServerAPI.GetServerAPI(PF, "")
        Assert.True(SAPI.NewRegister(id, "password1", "Test"))
        Assert.Equal("252", Login(SAPI, id, "password1"))
        Assert.False(SAPI.IsConnected)
        Assert.True(PF.USERID_Is_Null)

        ' The resend dialog: the user has the mail sent again, then gives up once and tries again once.
        Dim steps As New Queue(Of Action(Of Form))
        steps.Enqueue(Sub(dlg) dlg.Controls.OfType(Of Button).First(Function(b) b.Text = PF.GetWording("Button_ReSendEmail", True)).PerformClick())
        steps.Enqueue(Sub(dlg) dlg.CancelButton.PerformClick())
        steps.Enqueue(Sub(dlg) dlg.AcceptButton.PerformClick())
        Dim timer As New Timer With {.Interval = 300}
        AddHandler timer.Tick, Sub()
                                   If Application.OpenForms.Count > 0 AndAlso steps.Count > 0 Then steps.Dequeue()(Application.OpenForms(0))
                               End Sub
        timer.Start()
        Assert.False(PF.ShowReSendEmailDialog(id, SAPI))
        Assert.True(PF.ShowReSendEmailDialog(id, SAPI))
        timer.Dispose()
        Service.WaitFor(Function(l) l.StartsWith("Mail to " & id & ":"))
        Service.OpenVerificationMail(id)

        Assert.Equal("0", Login(SAPI, id, "password1"))
        Assert.Equal(id, PF.GetUID)

        Dim prov As New ServerAPI.NewRegister_Provison
        Assert.Equal("234", SAPI.API_NewRegister(prov, "en_US", id, "password1", New ServerAPI.NewRegister_UserInfo, "1", "", "").stratus)
        Assert.Equal("213", SAPI.API_NewRegister(prov, "en_US", "not-an-address", "password1", New ServerAPI.NewRegister_UserInfo, "1", "", "").stratus)
        Assert.Equal("211", SAPI.API_NewRegister(prov, "en_US", "", "password1", New ServerAPI.NewRegister_UserInfo, "1", "", "").stratus)
    End Sub

    <Fact>
    Public Sub FoldersAreFoundAndSummedForTheSignedInUserOnly()
        Dim SAPI As ServerAPI = ServerAPI.GetServerAPI(PF, "")
        Login(SAPI, StorageServiceFixture.Seeded, "password1")
        Dim syncFolder As String = SAPI.API_Propfind(PF.FolderID_SyncFolder, "MySyncFolder", ServerAPI.FItemType.TypeEmpty).FID
        Assert.NotEqual("", syncFolder)
        Assert.Equal(syncFolder, SAPI.API_Propfind(PF.FolderID_SyncFolder, "MySyncFolder", ServerAPI.FItemType.Folder).FID)
        Assert.Equal("", SAPI.API_Propfind(PF.FolderID_SyncFolder, "No such folder", ServerAPI.FItemType.TypeEmpty).FID)

        IO.File.WriteAllText(IO.Path.Combine(Service.Data, "storage", StorageServiceFixture.Seeded, "sync", "MySyncFolder", "a.txt"), "0123456789")
        Dim sum As ServerAPI.SumFolderSizeReturn = SAPI.API_SumFolderSize(syncFolder)
        Assert.Equal("0", sum.status)
        Assert.Equal(10L, sum.size)

        SAPI.API_ReleaseToken()
        Assert.Equal("", SAPI.API_Propfind(PF.FolderID_SyncFolder, "MySyncFolder", ServerAPI.FItemType.TypeEmpty).FID)
        Assert.Equal("2", SAPI.API_SumFolderSize(syncFolder).status)
    End Sub

    <Fact>
    Public Sub ThisMachineHasNoAutoAccount()
        Dim SAPI As ServerAPI = ServerAPI.GetServerAPI(PF, "")
        Assert.Equal(CInt(ServerAPI.SelfActivation_Return.ReturnStateEnum.Offside), SAPI.API_SelfActivation().ReturnState)
        SetPortal("http://127.0.0.1:1")
        Assert.Equal(CInt(ServerAPI.SelfActivation_Return.ReturnStateEnum.Fail), SAPI.API_SelfActivation().ReturnState)
    End Sub

End Class

Imports System.Windows.Forms
Imports Microsoft.Win32
Imports obsaZaDLL

''' <summary>ServerAPI as the wizards use it, against the stand-in storage service.</summary>
Public Class ServerAPITests
    Implements IClassFixture(Of StorageServiceFixture), IDisposable

    Private Const YoStore As String = StorageServiceFixture.YoStore
    Private ReadOnly PF As PublicFunction = PublicFunction.GetPF(200809170900, False)
    Private ReadOnly Service As StorageServiceFixture

    Public Sub New(ByVal service As StorageServiceFixture)
        Me.Service = service
        service.ClearSettings()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.CurrentUser.DeleteSubKeyTree(YoStore, False)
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

        StorageServiceFixture.SetPortal("http://127.0.0.1:1")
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
        Using ui As New WindowDriver(
            Sub(dlg) dlg.Controls.OfType(Of Button).First(Function(b) b.Text = PF.GetWording("Button_ReSendEmail", True)).PerformClick(),
            Sub(dlg) dlg.CancelButton.PerformClick(),
            Sub(dlg) dlg.AcceptButton.PerformClick())
            Assert.False(PF.ShowReSendEmailDialog(id, SAPI))
            Assert.True(PF.ShowReSendEmailDialog(id, SAPI))
            ui.AssertDone()
        End Using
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
        StorageServiceFixture.SetPortal("http://127.0.0.1:1")
        Assert.Equal(CInt(ServerAPI.SelfActivation_Return.ReturnStateEnum.Fail), SAPI.API_SelfActivation().ReturnState)
    End Sub

End Class

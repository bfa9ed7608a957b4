''' <summary>
''' A program's tests against the stand-in storage service: each test starts from this user's
''' settings cleared (but the service's address) and no recorded starts, and ends with the settings gone.
''' </summary>
Public MustInherit Class ProgramTests
    Implements IClassFixture(Of StorageServiceFixture), IDisposable

    Protected Const YoStore As String = StorageServiceFixture.YoStore
    Protected Const Seeded As String = StorageServiceFixture.Seeded
    Protected ReadOnly Service As StorageServiceFixture
    Protected ReadOnly PF As Global.obsaZaDLL.PublicFunction
    ''' <summary>Where the stand-ins of the programs and of the browser record each start.</summary>
    Protected ReadOnly StartedLog As String

    Protected Sub New(ByVal service As StorageServiceFixture)
        Me.Service = service
        service.ClearSettings()
        PF = Global.obsaZaDLL.PublicFunction.GetPF(200809170900)
        StartedLog = IO.Path.Combine(PF.TempFolder, "started.log")
        IO.File.Delete(StartedLog)
    End Sub

    ''' <summary>Stores credentials as the wizards do ("" stores none) and marks the program's wizard as run.</summary>
    Protected Sub StoreCredentials(ByVal id As String, ByVal pwd As String, ByVal regKey As String, ByVal apName As String)
        Dim C As New Global.obsaZaDLL.CRijndael
        If id <> "" Then PF.USERID = "Encrypt:" & C.StringEncrypt(C.StringEncrypt(id, ""), PF.GetPC_ID())
        If pwd <> "" Then PF.userPassword = "Encrypt:" & C.StringEncrypt(C.StringEncrypt(pwd, ""), PF.GetPC_ID())
        PF.SetFunctionWizardHadRun(regKey, apName, "")
    End Sub

    ''' <summary>Ends the engine a program started, then clears the settings.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        PF.KillRunningAWSservice()
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(YoStore, False)
    End Sub
End Class

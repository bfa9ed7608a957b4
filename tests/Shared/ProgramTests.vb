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

    Public Sub Dispose() Implements IDisposable.Dispose
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(YoStore, False)
    End Sub
End Class

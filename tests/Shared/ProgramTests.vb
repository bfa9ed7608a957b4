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

    ''' <summary>What an installation records for the engine: the program folder and the browser's languages.</summary>
    Protected Sub Installed()
        Using rk As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(YoStore)
            rk.SetValue("PATH", PF.WorkFolder)
        End Using
        Using rk As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Internet Explorer\International")
            rk.SetValue("AcceptLanguage", "en-US")
        End Using
    End Sub

    ''' <summary>Writes a value under the signed-in user's key, as the engine does.</summary>
    Protected Sub WriteUser(ByVal subKey As String, ByVal name As String, ByVal value As String)
        Using rk As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(YoStore & "\" & Seeded & "\" & subKey)
            rk.SetValue(name, value)
        End Using
    End Sub

    ''' <summary>Writes a value under the signed-in user's key from another process, as the engine records a file it refuses.</summary>
    Protected Sub WriteUserElsewhere(ByVal subKey As String, ByVal name As String, ByVal value As String)
        Dim script As String = IO.Path.Combine(Service.Data, "write.csx")
        IO.File.WriteAllText(script, "using (var k = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(@""" & YoStore & "\" & Seeded & "\" & subKey & """)) k.SetValue(@""" & name & """, @""" & value & """);")
        Process.Start("csharp", """" & script & """").WaitForExit()
    End Sub

    ''' <summary>Whether done becomes true within the seconds given, the window's messages handled meanwhile.</summary>
    Protected Shared Function Within(ByVal seconds As Integer, ByVal done As Func(Of Boolean)) As Boolean
        Dim until As Date = Now.AddSeconds(seconds)
        Do Until done() OrElse Now > until
            System.Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(50)
        Loop
        Return done()
    End Function

    ''' <summary>The ids of the running engines (Mono names their processes after itself).</summary>
    Protected Shared Function Engines() As List(Of Integer)
        Engines = New List(Of Integer)
        For Each p As Process In Process.GetProcesses()
            Try
                If p.Modules.Cast(Of ProcessModule)().Any(Function(m) m.ModuleName = "BriveriaWSService.exe") Then Engines.Add(p.Id)
            Catch ex As Exception
            End Try
        Next
    End Function

    ''' <summary>Ends the engine a program started, then clears the settings.</summary>
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        PF.KillRunningAWSservice()
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(YoStore, False)
    End Sub
End Class

''' <summary>The stand-in storage service, started for the tests with one verified account.</summary>
Public Class StorageServiceFixture
    Implements IDisposable

    Public Const Seeded As String = "seeded@example.com"
    Public Const YoStore As String = "SOFTWARE\OBSAZA\OmniStore\YoStore"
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

    ''' <summary>Sets the one-time code that signing in to the seeded account asks for ("" for none).</summary>
    Public Sub SetCode(ByVal code As String)
        Dim account As String = IO.Path.Combine(Data, "accounts", Seeded & ".txt")
        IO.File.WriteAllLines(account, IO.File.ReadAllLines(account).Select(Function(l) If(l.StartsWith("otp="), "otp=" & code, l)))
    End Sub

    ''' <summary>Clears this user's settings but the service's address.</summary>
    Public Sub ClearSettings()
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(YoStore, False)
        SetPortal(URL)
    End Sub

    ''' <summary>Points this user's programs at the service at url.</summary>
    Public Shared Sub SetPortal(ByVal url As String)
        Using rk As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(YoStore)
            rk.SetValue("servicePortalURL", url)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
        Server.WaitForExit()
        IO.Directory.Delete(Data, True)
    End Sub
End Class

Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' Works a program's windows as its user would, from a timer on the test's thread: each tick hands
''' the newest visible window to the next step, so steps also answer the message boxes and dialogs
''' a step opens. A minimized window (a program's loader, between one window and the next) gets none.
''' </summary>
Public Class WindowDriver
    Implements IDisposable

    Private ReadOnly Steps As New Queue(Of Action(Of Form))
    Private WithEvents Ticker As New Timer With {.Interval = 250}
    Private ReadOnly Deadline As Date = Now.AddSeconds(90)
    ''' <summary>The windows that a step is about to work or still works; the next step waits for another window.</summary>
    Private ReadOnly Busy As New List(Of Form)
    ''' <summary>What went wrong in a step; the driver then closes every window so the test ends.</summary>
    Private Failure As Exception

    Public Sub New(ByVal ParamArray steps As Action(Of Form)())
        For Each s As Action(Of Form) In steps
            Me.Steps.Enqueue(s)
        Next
        Ticker.Start()
    End Sub

    Private Sub Ticker_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Ticker.Tick
        If Application.OpenForms.Count = 0 Then Return
        Dim top As Form = Application.OpenForms(Application.OpenForms.Count - 1)
        If Failure IsNot Nothing OrElse Now > Deadline Then
            If Failure Is Nothing Then Failure = New TimeoutException(top.Text & " still open")
            top.Close()
        ElseIf Steps.Count > 0 AndAlso top.Visible AndAlso top.WindowState <> FormWindowState.Minimized AndAlso Not Busy.Contains(top) Then
            ' The step runs after this tick, so the ticks go on while it waits for a window it opened.
            Dim s As Action(Of Form) = Steps.Dequeue()
            Busy.Add(top)
            top.BeginInvoke(New Action(Sub()
                                           Try
                                               s(top)
                                           Catch ex As Exception
                                               Failure = ex
                                           Finally
                                               Busy.Remove(top)
                                           End Try
                                       End Sub))
        End If
    End Sub

    ''' <summary>Fails the test unless every step ran without an error.</summary>
    Public Sub AssertDone()
        If Failure IsNot Nothing Then Throw New Exception("a step failed", Failure)
        Assert.Equal(0, Steps.Count)
    End Sub

    ''' <summary>Closes a message box, with the named button if one is given, and returns its text.</summary>
    Public Shared Function Answer(ByVal box As Form, Optional ByVal button As String = Nothing) As String
        Answer = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)
        If button Is Nothing Then box.Close() Else box.Controls.OfType(Of Button)().First(Function(b) b.Text = button).PerformClick()
    End Function

    Public Shared Function Find(ByVal f As Form, ByVal name As String) As Control
        Return f.Controls.Find(name, True)(0)
    End Function

    ''' <summary>A component the form keeps but does not show, such as its folder dialog.</summary>
    Public Shared Function Hidden(ByVal f As Form, ByVal name As String) As Object
        Return f.GetType().GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)
    End Function

    ''' <summary>A click on the named control, as the mouse makes it.</summary>
    Public Shared Sub Click(ByVal f As Form, ByVal name As String)
        Raise(Find(f, name), "OnClick", EventArgs.Empty)
    End Sub

    ''' <summary>Raises one of the control's events through its protected On... method.</summary>
    Public Shared Sub Raise(ByVal c As Control, ByVal onMethod As String, ByVal e As EventArgs)
        c.GetType().GetMethod(onMethod, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {e})
    End Sub

    ''' <summary>
    ''' Starts a program's hidden loader as the program does, working the windows it opens with
    ''' steps. A loader ends its thread's message loop, so it runs on a thread of its own, where
    ''' Mono reports the ended loader as disposed.
    ''' </summary>
    Public Shared Sub RunLoader(ByVal startLoader As Action, ByVal ParamArray steps As Action(Of Form)())
        Dim failure As Exception = Nothing
        Dim program As New Threading.Thread(
            Sub()
                Try
                    Using ui As New WindowDriver(steps)
                        Try
                            startLoader()
                        Catch ex As ObjectDisposedException
                        End Try
                        ui.AssertDone()
                    End Using
                Catch ex As Exception
                    failure = ex
                End Try
            End Sub)
        program.SetApartmentState(Threading.ApartmentState.STA)
        program.Start()
        program.Join()
        If failure IsNot Nothing Then Throw New Exception("the run failed", failure)
    End Sub

    ''' <summary>Whether the stand-in of the named program records a start in started.log within 5 seconds.</summary>
    Public Shared Function WasStarted(ByVal startedLog As String, ByVal name As String) As Boolean
        For i As Integer = 1 To 50
            If IO.File.Exists(startedLog) Then Return IO.File.ReadAllText(startedLog).Contains(name)
            Threading.Thread.Sleep(100)
        Next
        Return False
    End Function

    ''' <summary>
    ''' Puts the browser stand-in on this process's PATH under each address, so that a program opening
    ''' one of them records it in started.log (Mono looks an address up as a program on PATH).
    ''' </summary>
    Public Shared Sub LinkBrowser(ByVal ParamArray urls As String())
        For Each url As String In urls
            LinkOnPath("browser/browser", url)
        Next
    End Sub

    ''' <summary>Puts the file-manager stand-in on this process's PATH as explorer.exe, so that a folder a program shows is recorded in started.log.</summary>
    Public Shared Sub LinkExplorer()
        LinkOnPath("explorer/explorer.exe", "explorer.exe")
    End Sub

    Private Shared Sub LinkOnPath(ByVal stub As String, ByVal name As String)
        Dim web As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "web")
        Dim target As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../stubs", stub))
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(web & "/" & name))
        Process.Start(New ProcessStartInfo("ln", "-sf """ & target & """ """ & web & "/" & name & """") With {.UseShellExecute = False}).WaitForExit()
        If Not Environment.GetEnvironmentVariable("PATH").StartsWith(web) Then Environment.SetEnvironmentVariable("PATH", web & ":" & Environment.GetEnvironmentVariable("PATH"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Ticker.Dispose()
    End Sub
End Class

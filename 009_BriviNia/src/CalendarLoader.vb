' On form load, this launcher allows only one running copy, sets up the PF and SAPI objects, then
' starts a companion executable either directly or after a CalendarWizard dialog returns OK. The
' wizard is handed the same PF and SAPI objects the loader created. PF must be obtained first,
' since every later step uses it. The loader then ends its own thread, so it only launches and
' never stays open.
Imports obsaZaDLL
Imports System.Windows.Forms
Imports System.Security.AccessControl
Imports System.Runtime.InteropServices

Public Class CalendarLoader
    Private PF As obsaZaDLL.PublicFunction
    Private SAPI As obsaZaDLL.ServerAPI
    Private WizardForm As CalendarWizard

    Function PrevInstance() As Boolean
        Dim allProcs As Process() = {}
        Try
            ' Compare the number of procceses that match this code.

            Using thisProc As Process = Process.GetCurrentProcess
                allProcs = Process.GetProcessesByName(thisProc.ProcessName)
            End Using
            ' UBound of an n-element array is n-1, and the current process is in the list, so two
            ' same-named processes give 1 (True) while this process alone gives 0 (False).
            If UBound(allProcs) > 0 Then
                PrevInstance = True
            Else
                PrevInstance = False
            End If
        Catch ex As Exception
            ' If the process list cannot be read, startup continues as if no other copy runs.
            PrevInstance = False
        Finally
            ' Each returned Process is disposed even after an exception; the empty initial array
            ' keeps this loop valid.
            For Each p As Process In allProcs
                p.Dispose()
            Next
        End Try
    End Function

    Private Sub Loader_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        If PrevInstance() Then
            Try
                Try
                    Application.Exit()
                    Exit Sub
                Catch ex As Exception
                    Exit Sub
                End Try
            Catch ex As Exception

            End Try
        End If

        Try
            ' Failure here shows the message and ends the thread.
            PF = PublicFunction.GetPF("200809170900", False)
            PF.NowWorkingAP_ForResx = AP_Name
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Try
                Application.ExitThread()
            Catch ex2 As Exception

            End Try
            Exit Sub
        End Try

        Try
            If Not (PF.USERID_Is_Null = True) And (PF.userPassword_Is_Null = True) Then
                Try
                    Application.Exit()
                    Exit Sub
                Catch ex2 As Exception
                    Exit Sub
                End Try
            End If
        Catch ex As Exception

        End Try

        Try
            PF.CreateUserRegSetting(RegKey_Name)
        Catch ex As Exception

        End Try

        Try
            ' If this fails, SAPI stays Nothing and the wizard still receives it.
            SAPI = obsaZaDLL.ServerAPI.GetServerAPI(PF, "")
        Catch ex As Exception

        End Try

        Try
            If PF.CheckFunctionWizardHadRun(RegKey_Name, AP_Name, "") = True Then
                Call RunAP()
            Else
                Me.WizardForm = New CalendarWizard()
                Me.WizardForm.PF = PF
                Me.WizardForm.SAPI = SAPI
                ' Any result other than OK skips the launch.
                If Me.WizardForm.ShowDialog() = DialogResult.OK Then
                    Call RunAP()
                End If
                Me.WizardForm.Dispose()
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Try
                Application.ExitThread()

            Catch ex2 As Exception

            End Try
            Exit Sub

        End Try
        Try
            Application.ExitThread()

        Catch ex As Exception

        End Try

    End Sub

    Private Sub RunAP()
        Dim StartInfo As ProcessStartInfo

        Try
            ' An assembly named Cal in directory D gives D\Cal_O.EXE.
            StartInfo = New ProcessStartInfo( _
                My.Application.Info.DirectoryPath & "\" & _
                My.Application.Info.AssemblyName & "_O.EXE")
            StartInfo.UseShellExecute = True
            StartInfo.Verb = "open"
            ' Start failures are swallowed, and the loader still exits.
            Process.Start(StartInfo)
        Catch ex As Exception


        End Try

        StartInfo = Nothing

    End Sub


End Class

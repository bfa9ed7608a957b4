' When the form loads, it quits if another process with the same name is running, then obtains a
' shared PF object and a server API. It then checks whether a setup wizard has already run for
' this application's registry key. If it has, it opens a web address built from a wording entry
' plus the URL-encoded web authentication string; otherwise it shows the wizard first and opens
' the address only when the wizard returns OK. PF must exist before the credential checks, the
' registry setup and the API creation, since each of them uses it. Every path ends the
' application, so the form never stays open.
Imports System.Web

Public Class GoToWebLoader

    Private PF As obsaZaDLL.PublicFunction
    Private SAPI As obsaZaDLL.ServerAPI
    Private WizardForm As GoToWebWizard


    ''' <summary>
    ''' Looks up processes that share the current process's name. That list includes the current
    ''' process itself, so a UBound above 0 (two or more entries) means another instance exists. Any
    ''' failure reports no prior instance.
    ''' </summary>
    Public Function PrevInstance() As Boolean
        Dim allProcs As System.Diagnostics.Process() = {}
        Try
            Using thisProc As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess
                allProcs = System.Diagnostics.Process.GetProcessesByName(thisProc.ProcessName)
            End Using
            If UBound(allProcs) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            ' Disposes every process handle from the lookup, even after a failure, when the empty
            ' starting array makes this loop do nothing.
            For Each p As System.Diagnostics.Process In allProcs
                p.Dispose()
            Next
        End Try
    End Function

    Private Sub Loader_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If PrevInstance() = True Then
            Try
                Application.Exit()
            Catch ex As Exception

            End Try
            Return
        End If

        Try
            PF = obsaZaDLL.PublicFunction.GetPF(200809170900)
            PF.NowWorkingAP_ForResx = RaldeBex.PublicModule.AP_Name
        Catch ex As Exception
            ' Only a missing PF stops the loader; if setting NowWorkingAP_ForResx fails after PF
            ' was obtained, loading continues.
            If PF Is Nothing Then
                Windows.Forms.MessageBox.Show(ex.Message)
                Try
                    Application.ExitThread()
                Catch ex1 As Exception

                End Try
                Return
            End If
        End Try

        Try
            ' If either credential is null and the backup executable exists in the work folder,
            ' the loader quits without a message.
            If (PF.USERID_Is_Null Or PF.userPassword_Is_Null) AndAlso System.IO.File.Exists(PF.WorkFolder & "ASUSWSSCBackup.exe") = True Then
                'setup backup not run!!
                Try
                    Application.Exit()
                Catch ex As Exception

                End Try
                Return
            End If
        Catch ex As Exception

        End Try

        Try
            ' A stored user ID with no password also makes the loader quit silently.
            If (PF.USERID_Is_Null = False And PF.userPassword_Is_Null = True) Then
                Try
                    Application.Exit()
                Catch ex As Exception

                End Try
                Return
            End If
        Catch ex As Exception

        End Try

        Try
            PF.CreateUserRegSetting(RaldeBex.PublicModule.RegKey_Name)
        Catch ex As Exception

        End Try

        Try
            ' If this fails, SAPI stays Nothing and is still handed to the wizard.
            SAPI = obsaZaDLL.ServerAPI.GetServerAPI(PF)
        Catch ex As Exception

        End Try

        Try
            If PF.CheckFunctionWizardHadRun(PublicModule.RegKey_Name, PublicModule.AP_Name) = True Then
                Try
                    ' Encoding keeps the authentication string intact when it is appended to the
                    ' URL as text.
                    Dim UrlEncodeString As String = HttpUtility.UrlEncode(PF.GetWebAuthenString())
                    System.Diagnostics.Process.Start(PF.GetWording("URL_BriveriaWebStroage", True) & UrlEncodeString)
                Catch ex As Exception

                End Try
            Else
                WizardForm = New GoToWebWizard
                WizardForm.PF = PF
                WizardForm.SAPI = SAPI
                If WizardForm.ShowDialog = Windows.Forms.DialogResult.OK Then
                    Try
                        Dim UrlEncodeString As String = HttpUtility.UrlEncode(PF.GetWebAuthenString())
                        System.Diagnostics.Process.Start(PF.GetWording("URL_BriveriaWebStroage", True) & UrlEncodeString)
                    Catch ex As Exception

                    End Try
                End If
                ' The wizard is disposed whatever its dialog result, since it is not reused.
                WizardForm.Dispose()
            End If
        Catch ex As Exception
            ' Shows errors from the wizard check or dialog before ending the thread.
            Windows.Forms.MessageBox.Show(ex.Message)
            Try
                Application.ExitThread()
            Catch ex1 As Exception

            End Try
            Return
        End Try
        Try
            ' Ends the thread on the normal path too.
            Application.ExitThread()
        Catch ex1 As Exception

        End Try
    End Sub

End Class

' Starts the sync-folder launcher when its form loads. It exits if another process with the same
' name is running, then gets a shared PublicFunction object and a ServerAPI. It shows either the
' settings dialog or the first-run wizard, depending on a stored flag. When the wizard is
' accepted, it records that the wizard ran and can open the sync folder in the shell. Every path
' through the load handler ends by exiting the application, so the form only hosts this startup
' sequence.
Option Strict Off
Option Explicit On

Imports obsaZaDLL
Public Class MySyncFolderLoader

    Private PF As PublicFunction
    Private SAPI As ServerAPI

    Private SettingForm As MySyncFolderSetting
    Private WizardForm As MySyncFolderWizard

    ''' <summary>
    ''' Gets every process that shares this process's name; UBound gives the last index, so one
    ''' running copy yields 0 and two yield 1, and only a second copy returns True. Any failure
    ''' counts as no earlier instance.
    ''' </summary>
    Public Function PrevInstance() As Boolean
        Dim allProcs As Diagnostics.Process() = {}
        Try
            Dim appCount As Integer
            Using thisProc As Diagnostics.Process = Diagnostics.Process.GetCurrentProcess
                allProcs = System.Diagnostics.Process.GetProcessesByName(thisProc.ProcessName)
            End Using
            appCount = UBound(allProcs)
            If appCount > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            ' Disposes every Process handle from GetProcessesByName, even after an exception; the
            ' array starts empty, so the loop does nothing if the lookup failed.
            For Each p As Diagnostics.Process In allProcs
                p.Dispose()
            Next
        End Try
    End Function

    Private Sub Loader_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If PrevInstance() Then
            Try
                Application.Exit()
            Catch ex As Exception

            End Try
            Return
        End If

        Try
            ' Failing to obtain PF is fatal: the message is shown and the thread exits, because
            ' every later step uses PF.
            PF = PublicFunction.GetPF(200809170900, False)
            PF.NowWorkingAP_ForResx = PublicModule.AP_Name
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Try
                Application.ExitThread()
            Catch ex1 As Exception

            End Try
            Return
        End Try
        Try
            ' A stored user ID without a password ends the launcher before any dialog.
            If PF.USERID_Is_Null = False And PF.userPassword_Is_Null = True Then
                Try
                    Application.Exit()
                Catch ex As Exception

                End Try
                Return
            End If
        Catch ex As Exception

        End Try
        Try
            ' Registry setup and ServerAPI creation each swallow their own errors, so a failed
            ' ServerAPI leaves SAPI as Nothing while the dialogs below still open with it.
            PF.CreateUserRegSetting(PublicModule.RegKey_Name)
        Catch ex As Exception

        End Try
        Try
            SAPI = ServerAPI.GetServerAPI(PF, "")
        Catch ex As Exception

        End Try

        Try
            ' The flag read here is written only after the wizard returns OK, so cancelling the
            ' wizard shows it again on the next launch.
            If PF.CheckFunctionWizardHadRun(PublicModule.RegKey_Name, PublicModule.AP_Name, "") = True Then
                SettingForm = New MySyncFolderSetting
                SettingForm.PF = PF
                SettingForm.SAPI = SAPI
                If SettingForm.ShowDialog() = Windows.Forms.DialogResult.OK Then

                End If
                ' Forms shown with ShowDialog are not disposed when they close, so each dialog is
                ' disposed explicitly here and after the wizard.
                SettingForm.Dispose()
                SettingForm = Nothing
            Else
                WizardForm = New MySyncFolderWizard
                WizardForm.PF = PF
                WizardForm.SAPI = SAPI
                If WizardForm.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    PF.SetFunctionWizardHadRun(PublicModule.RegKey_Name, PublicModule.AP_Name, "")
                    If WizardForm.ShowMySyncFolder = True Then
                        Dim LaunchStringArg As String = ""
                        LaunchStringArg = PF.MySyncFolderState_MySyncFolderPath
                        Dim ExplorerFolder As String = PF.MySyncFolderState_MySyncFolderPath()
                        ' Opens the stored sync path when that directory exists; otherwise builds
                        ' a folder path under the system default disk from the user ID.
                        If IO.Directory.Exists(ExplorerFolder) = True Then
                            LaunchStringArg = ExplorerFolder
                        Else
                            Dim StrAPData As String = ""
                            Dim UserID_Temp As String = PF.USERID
                            ' A user ID of the form "Encrypt:<payload>" is decrypted twice, first
                            ' with the PC ID; if decryption throws, the stored text is used in the
                            ' path unchanged.
                            If UserID_Temp.Split(":").GetValue(0) = "Encrypt" Then
                                Dim cipher As New CRijndael
                                Try
                                    UserID_Temp = cipher.StringDecrypt(cipher.StringDecrypt(UserID_Temp.Split(":").GetValue(1), PF.GetPC_ID()), "")
                                Catch ex As Exception

                                End Try
                                cipher = Nothing
                            End If
                            StrAPData = IO.Path.GetFullPath(PF.GetSystemDefaultDisk() & "BRIVERIA WebStorage\" & UserID_Temp & "\MySyncFolder\")
                            LaunchStringArg = StrAPData
                        End If
                        Dim StartInfo1 As New ProcessStartInfo(LaunchStringArg)
                        Try
                            ' UseShellExecute with the "open" verb makes the shell open the folder
                            ' path instead of trying to run it as a program.
                            StartInfo1.UseShellExecute = True
                            StartInfo1.Verb = "open"
                            System.Diagnostics.Process.Start(StartInfo1)
                        Catch ex As Exception

                        End Try
                        StartInfo1 = Nothing
                    End If
                End If
                WizardForm.Dispose()
                WizardForm = Nothing
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Try
                Application.ExitThread()
            Catch ex1 As Exception

            End Try
            Try
                Application.Exit()
            Catch ex1 As Exception

            End Try
            Return
        End Try

        ' Both exit calls run after either dialog closes, so the loader never stays open as a
        ' visible window.
        Try
            Application.ExitThread()
        Catch ex As Exception

        End Try
        Try
            Application.Exit()
        Catch ex As Exception

        End Try

    End Sub
End Class

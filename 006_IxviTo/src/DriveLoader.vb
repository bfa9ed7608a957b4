' Decides at startup whether to quit, show the setup wizard, or launch the main application.
' Loader_Load first calls PrevInstance to stop a second copy, then builds the shared PF helper and
' server API object. It checks the stored user ID and password and whether the wizard has already
' run. PF and SAPI are handed to a DriveWizard dialog, and RunAP is reached only when the wizard
' returns OK or a stored ordinary account exists. Each path out of Loader_Load calls
' Application.Exit or ExitThread.
Imports System.Diagnostics

Public Class DriveLoader
    Private PF As obsaZaDLL.PublicFunction
    Private SAPI As obsaZaDLL.ServerAPI
    Private WizardForm As DriveWizard
    Public Function PrevInstance() As Boolean
        Dim thisProc As Process = Process.GetCurrentProcess()
        Dim allProcs As Process() = Process.GetProcessesByName(thisProc.ProcessName)

        Try
            ' The array includes this process, so one running copy gives UBound 0 (False) and a
            ' second copy gives 1 (True).
            PrevInstance = UBound(allProcs) > 0
        Catch ex As Exception
            Return False
        Finally
            thisProc.Dispose()
            For Each p As Process In allProcs
                p.Dispose()
            Next
        End Try
    End Function
    Private Sub Loader_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        If PrevInstance() Then
            Try
                Application.Exit()
            Catch ex As Exception
            End Try

            Exit Sub
        End If
        Try
            ' Every later step depends on PF, so a failure here shows the error and ends instead
            ' of continuing.
            PF = obsaZaDLL.PublicFunction.GetPF(CStr(200809170900L), False)
            PF.NowWorkingAP_ForResx = AP_Name
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Try
                Application.ExitThread()
            Catch ex1 As Exception
            End Try
            Exit Sub
        End Try

        Try
            ' If the user ID or the password is missing and that executable sits in the work
            ' folder, the loader quits without any message.
            If PF.USERID_Is_Null = True Or PF.userPassword_Is_Null = True Then
                If System.IO.File.Exists(PF.WorkFolder + "ASUSWSSCBackup.exe") Then
                    Try
                        Application.Exit()
                    Catch ex As Exception

                    End Try

                    Exit Sub
                End If
            End If
        Catch ex As Exception
        End Try

        Try
            ' A stored ID with no password also quits silently.
            If PF.USERID_Is_Null = False And PF.userPassword_Is_Null = True Then
                Try
                    Application.Exit()
                Catch ex As Exception
                End Try

                Exit Sub
            End If
        Catch ex As Exception

        End Try

        Try
            ' Failures here and in the server API call below are ignored, so SAPI can stay Nothing
            ' when it is passed to the wizard.
            PF.CreateUserRegSetting(RegKey_Name)
        Catch ex As Exception
        End Try

        Try
            SAPI = obsaZaDLL.ServerAPI.GetServerAPI(PF, "")
        Catch ex As Exception
        End Try

        Try
            If PF.CheckFunctionWizardHadRun(RegKey_Name, AP_Name, "") = True Then
                Dim cipher As New obsaZaDLL.CRijndael
                Dim UID As String = PF.USERID
                Dim PWD As String = PF.userPassword
                Dim PCId As String = PF.GetPC_ID

                ' A value tagged "Encrypt:" holds two layers; the outer one is keyed by this PC's
                ' ID and must be removed first. A tag with nothing after the colon throws, and the
                ' catch below shows why and ends the thread.
                If UID.Split(CChar(":")).GetValue(0) = "Encrypt" Then
                    UID = cipher.StringDecrypt(cipher.StringDecrypt(UID.Split(CChar(":")).GetValue(1), PCId), "")
                End If

                If PWD.Split(CChar(":")).GetValue(0) = "Encrypt" Then
                    PWD = cipher.StringDecrypt(cipher.StringDecrypt(PWD.Split(CChar(":")).GetValue(1), PCId), "")
                End If

                ' An empty ID, or one starting with "@@", is handled as an auto account: the
                ' wizard is reopened with IsAutoAccount = 1 and the decrypted credentials.
                If UID.StartsWith("@@") = True Or UID = "" Then
                    WizardForm = New DriveWizard
                    WizardForm.PF = PF
                    WizardForm.SAPI = SAPI

                    WizardForm.IsAutoAccount = 1
                    WizardForm.AutoAccount_UID = UID
                    WizardForm.AutoAccount_PWD = PWD

                    If WizardForm.ShowDialog = Windows.Forms.DialogResult.OK Then
                        RunAP()
                    End If
                    WizardForm.Dispose()
                Else
                    RunAP()
                End If
            Else
                ' The wizard has never completed, so it runs with no preset account.
                WizardForm = New DriveWizard
                WizardForm.PF = PF
                WizardForm.SAPI = SAPI

                If WizardForm.ShowDialog = Windows.Forms.DialogResult.OK Then
                    RunAP()
                End If
                WizardForm.Dispose()
            End If


        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Try
                Application.ExitThread()
            Catch ex1 As Exception
            End Try
            Exit Sub
        End Try

        Try
            ' Reached after the wizard closes or RunAP returns, so the loader form never stays
            ' open.
            Application.ExitThread()
        Catch ex As Exception

        End Try
    End Sub

#Region " 執行 Program "

    '' 執行SCBackup程式
    Private Sub RunAP()
        ' Launching the main program is left entirely to PF.
        PF.RunBrivetixStorage()
    End Sub

#End Region
End Class

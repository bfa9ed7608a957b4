''' <summary>
''' Acts as a launcher whose Load handler picks which dialog to show and then ends the application.
''' It stops early if another process with the same name is running. Otherwise it obtains the shared
''' PF and SAPI objects and either runs BackupWizard or goes straight to RunAP, which opens
''' BackupSetting modally. PF and SAPI are handed to whichever form is shown, so they are set before
''' any dialog opens.
''' </summary>
Public Class BackupLoader

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    Private PF As obsaZaDLL.PublicFunction
    Private SAPI As obsaZaDLL.ServerAPI

    Private SettingForm As BackupSetting
    Private WizardForm As BackupWizard

    ''' <summary>
    ''' Counts processes with this process's name, including the current one, so UBound above zero
    ''' means at least two; with one match UBound is 0 and the result is False. Any exception yields
    ''' False, and each fetched process object is disposed in Finally.
    ''' </summary>
    Public Function PrevInstance() As Boolean
        Dim allProcs As Process() = {}
        Try
            Using thisProc As Process = Process.GetCurrentProcess
                allProcs = Process.GetProcessesByName(thisProc.ProcessName)
            End Using
            If UBound(allProcs) > 0 Then
                PrevInstance = True
            Else
                PrevInstance = False
            End If
        Catch ex As Exception
            PrevInstance = False
        Finally
            For Each p As Process In allProcs
                p.Dispose()
            Next
        End Try
    End Function

    Private Sub Loader_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A second instance quits here, before PF is created.
        If PrevInstance() Then
            Try
                Application.Exit()
            Catch ex As Exception
            End Try
            Exit Sub
        End If

        Try
            PF = obsaZaDLL.PublicFunction.GetPF(200809170900, False)
            PF.NowWorkingAP_ForResx = AP_Name
        Catch ex As Exception
            ' Nothing later can run without PF, so the error is shown and the thread ends.
            MessageBox.Show(ex.Message)
            Try
                Application.ExitThread()
            Catch ex2 As Exception
            End Try
            Exit Sub
        End Try

        Try
            ' Both SIDs are cleared on every start.
            If PF.Backup_SID <> "" Then PF.Backup_SID = ""
            If PF.Sync_SID <> "" Then PF.Sync_SID = ""
        Catch ex As Exception
        End Try

        Try
            ' A stored user ID without a password ends the launcher without showing any form.
            If (PF.USERID_Is_Null = False) And (PF.userPassword_Is_Null = True) Then
                Try
                    Application.Exit()
                Catch ex As Exception
                End Try
                Exit Sub
            End If
        Catch ex As Exception
        End Try

        Try
            PF.CreateUserRegSetting(RegKey_Name)
        Catch ex As Exception
        End Try

        Try
            ' If this throws, SAPI stays Nothing and is still passed to the forms.
            SAPI = obsaZaDLL.ServerAPI.GetServerAPI(PF, "")
        Catch ex As Exception
        End Try

        Try
            If PF.CheckFunctionWizardHadRun(RegKey_Name, AP_Name, "") = True Then
                With New obsaZaDLL.CRijndael
                    Dim UID As String = PF.USERID
                    Dim PWD As String = PF.userPassword
                    Dim PC As String = PF.GetPC_ID

                    ' Values stored as "Encrypt:<data>" go through two StringDecrypt passes, the
                    ' inner one keyed by the PC id; other values are used as stored.
                    If UID.Split(":").GetValue(0) = "Encrypt" Then UID = .StringDecrypt(.StringDecrypt(UID.Split(":").GetValue(1), PC), "")
                    If PWD.Split(":").GetValue(0) = "Encrypt" Then PWD = .StringDecrypt(.StringDecrypt(PWD.Split(":").GetValue(1), PC), "")

                    ' An empty ID or one starting with "@@" reopens the wizard in auto-account
                    ' mode with the decoded credentials.
                    If UID.StartsWith("@@") Or UID = "" Then
                        WizardForm = New BackupWizard
                        WizardForm.PF = PF
                        WizardForm.SAPI = SAPI
                        WizardForm.IsAutoAccount = 1
                        WizardForm.AutoAccount_UID = UID
                        WizardForm.AutoAccount_PWD = PWD
                        If WizardForm.ShowDialog = DialogResult.OK Then
                            RunAP()
                        End If
                        WizardForm.Dispose()
                        WizardForm = Nothing
                    Else
                        RunAP()
                    End If
                End With
            Else
                WizardForm = New BackupWizard
                WizardForm.PF = PF
                WizardForm.SAPI = SAPI
                If WizardForm.ShowDialog = DialogResult.OK Then
                    ' The wizard is marked as run only after OK, so cancelling brings it back on
                    ' the next start.
                    PF.SetFunctionWizardHadRun(RegKey_Name, AP_Name, "")
                    RunAP()
                End If
                WizardForm.Dispose()
                WizardForm = Nothing
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Try
                Application.ExitThread()
            Catch ex2 As Exception
            End Try
            Exit Sub
        End Try

        ' Each exit call has its own Try, so a failure in one does not skip the other.
        Try
            Application.ExitThread()
        Catch ex As Exception
        End Try
        Try
            Application.Exit()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub RunAP()
        ' Assignment errors are swallowed, so the dialog still opens, and it is disposed once
        ' closed.
        SettingForm = New BackupSetting
        Try
            SettingForm.PF = Me.PF
            SettingForm.SAPI = Me.SAPI
        Catch ex As Exception
        End Try
        SettingForm.ShowDialog()
        SettingForm.Dispose()
        SettingForm = Nothing
    End Sub
End Class

' Runs a multi-page wizard form that sets up backup sources and then signs the user in or
' registers a new account. The nowStep counter drives the flow. Next and Back change it, LoadStep
' shows the matching panel, and NextClickHandle checks the page being left: page 1 checks the
' folder choices and page 5 performs login or registration. A background thread asks the server
' once about an automatic account and fills IsAutoAccount and the AutoAccount fields, which
' GetNewAccount and LoadStep read later. While the login page is open, a timer polls for stored
' credentials. LeaveWizard saves the chosen backup rules, enables the backup service and ends the
' dialog with OK.
Imports System.Drawing.Drawing2D
Imports LidorSystems.IntegralUI
Imports Microsoft.Win32

Imports System.Data.SQLite

Public Class BackupWizard
    Public PF As obsaZaDLL.PublicFunction
    Public SAPI As obsaZaDLL.ServerAPI

    ''' <summary>
    ''' Zero-based page index: 0 is the intro, 1 the folder choice, 2 to 4 information pages and 5
    ''' the login or new-account page. LoadStep treats any value above 5 as the end and leaves the
    ''' wizard, and Next only advances once NextClickHandle accepts the current page.
    ''' </summary>
    Public nowStep As Integer = 0
    ''' <summary>
    ''' Set by CheckMBState together with IsAutoAccount; it becomes True only when the server
    ''' reported an automatic account.
    ''' </summary>
    Private ComeInAutoAccount As Boolean = False

    ''' <summary>
    ''' Holds the last result code from Login, or is empty after a success or after the username is
    ''' edited. ChangeLoginView reads it to choose between the OTP field, the lock link or neither.
    ''' </summary>
    Private LoginFailState As String = ""
    ''' <summary>
    ''' Created the first time the login page is shown and stopped by every LoadStep call, so it
    ''' polls only while the login page is on screen.
    ''' </summary>
    Private WithEvents LoginCheckTimer As System.Windows.Forms.Timer

    ''' <summary>
    ''' The form and the title picture both start a drag on MouseDown and are wired here; their
    ''' MouseMove handlers are bound through Handles clauses.
    ''' </summary>
    Public Sub New()
        ' 此呼叫為設計工具所需。
        InitializeComponent()
        AddHandler Me.MouseDown, AddressOf Form2_MouseDown
        AddHandler PictureBox_Title.MouseDown, AddressOf PictureBox_Title_MouseDown
    End Sub

    ''' <summary>
    ''' Each startup action sits in its own Try, so a failure in one still lets the rest run.
    ''' nowStep is 0 at this point, so LoadStep shows the intro page, and the automatic-account
    ''' check starts early so its result can be ready by the login page.
    ''' </summary>
    Private Sub GalviZoWizard_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        Try
            Me.Text = AP_Name
        Catch ex As Exception

        End Try

        Try
            LoadStep()
        Catch ex As Exception

        End Try

        Try
            RunAutoAccountCheckThread()
        Catch ex As Exception

        End Try

        ' Setting TopMost to True and straight back to False raises the window above others once
        ' without leaving it pinned on top.
        Try
            '起始時先讓這個Form上到最前面一次
            Me.TopMost = True
            '再把設定的TopMost值給回來
            Me.TopMost = False
        Catch ex As Exception

        End Try

        PF.ChangeFormLabelFontToSystemFort(Me)
    End Sub

    ''' <summary>
    ''' Registers a new account with hardware details attached: it collects the details, calls
    ''' API_NewRegister, then reacts to the returned status code. Some codes trigger a second
    ''' request without the hardware data. Messages for failures go through RegisterMsgbox.
    ''' </summary>
    Private Function CreateNewAccount(New_ID As String, New_PWD As String) As String
        Dim Result As Integer
        Dim tmpNewRegister_Return As New obsaZaDLL.ServerAPI.NewRegister_Return
        Dim tmp_ProvisonInfo As New obsaZaDLL.ServerAPI.NewRegister_Provison
        Dim newUserInfo As New obsaZaDLL.ServerAPI.NewRegister_UserInfo

        '先取到主機卡關資料
        tmp_ProvisonInfo.IgnoreHardwareData = False
        Dim tmpSelfActivationInfo As String = PF.SelfActivationInfo

        Dim icount As Integer = 0
        ' Waits for a registry value to appear and re-reads the info on each pass. icount reaches
        ' 4 on the fourth pass and exits, so there are at most three one-second sleeps before
        ' parsing whatever is available. CreateSubKey opens the key or creates it, so a missing
        ' key does not make the read fail.
        Do While Registry.CurrentUser.CreateSubKey("SOFTWARE\OBSAZA\OmniStore\YoStore", RegistryKeyPermissionCheck.ReadWriteSubTree).GetValue("SINFO", "") = ""
            icount += 1

            If icount > 3 Then
                Exit Do
            End If
            '-----------如果卡關資料為空則等一下再試
            System.Threading.Thread.Sleep(1000)
            tmpSelfActivationInfo = PF.SelfActivationInfo
        Loop
        ' The info is a semicolon-separated list of key:value pairs, and only the text before and
        ' after the first colon is used. For example, "mac:ab;uuid:cd" sets mac to ab and uuid to
        ' cd. Keys other than the five checked below are ignored.
        Dim tmpArray() As String = tmpSelfActivationInfo.Split(";")
        For Result = 0 To tmpArray.Length - 1
            If tmpArray(Result).Split(":").GetValue(0) = "manufacturer" Then
                tmp_ProvisonInfo.manufacturer = tmpArray(Result).Split(":").GetValue(1)
            ElseIf tmpArray(Result).Split(":").GetValue(0) = "productname" Then
                tmp_ProvisonInfo.productname = tmpArray(Result).Split(":").GetValue(1)
            ElseIf tmpArray(Result).Split(":").GetValue(0) = "machineid" Then
                tmp_ProvisonInfo.machineid = tmpArray(Result).Split(":").GetValue(1)
            ElseIf tmpArray(Result).Split(":").GetValue(0) = "mac" Then
                tmp_ProvisonInfo.mac = tmpArray(Result).Split(":").GetValue(1)
            ElseIf tmpArray(Result).Split(":").GetValue(0) = "uuid" Then
                tmp_ProvisonInfo.uuid = tmpArray(Result).Split(":").GetValue(1)
            End If
        Next

        ' An empty mac is logged together with the encrypted raw info and replaced with a fixed
        ' placeholder, so the request still carries a value.
        If tmp_ProvisonInfo.mac = "" Then
            PF.LogEvent("NewRegister", New_ID.Trim & " mac null =>" & PF.EncryptString(tmpSelfActivationInfo, "", True), obsaZaDLL.PublicFunction.LogLevel.error)
            tmp_ProvisonInfo.mac = "MAC_ADDR_NA"
        End If

        tmp_ProvisonInfo.clienttype = "0"
        tmp_ProvisonInfo.clientversion = PF.ClientVersion

        tmpNewRegister_Return = SAPI.API_NewRegister(tmp_ProvisonInfo, PF.LanguageSetCheck_ForServer, New_ID.Trim, New_PWD.Trim, newUserInfo, "1", "", "")
        ' Status "0" shows the verification reminder. "3" and "256" resend the same request with
        ' IgnoreHardwareData set, and "255" switches to API_UpdateLogin. Any other code clears the
        ' login flag and shows a message.
        If tmpNewRegister_Return.stratus = "0" Then
            '>> 0 AND 210 註冊成功，但是發開一封嗶嗶要驗證的mail.(210應該就是這樣)
            PF.PopNewPopWindows = PF.GetWording("Form_remind_verification", True)
        ElseIf tmpNewRegister_Return.stratus = "3" Then
            '====3此時請再傳後送一次,不帶卡關資料
            PF.LogEvent("NewRegister", New_ID.Trim & " other null =>" & PF.EncryptString(tmpSelfActivationInfo, "", True), obsaZaDLL.PublicFunction.LogLevel.error)
            tmp_ProvisonInfo.IgnoreHardwareData = True
            tmpNewRegister_Return = SAPI.API_NewRegister(tmp_ProvisonInfo, PF.LanguageSetCheck_ForServer, New_ID.Trim, New_PWD.Trim, newUserInfo, "1", "", "")
            If tmpNewRegister_Return.stratus = "0" Then
                '>> 0 AND 210 註冊成功，但是發開一封嗶嗶要驗證的mail.(210應該就是這樣)
                PF.PopNewPopWindows = PF.GetWording("Form_remind_verification", True)
            Else
                PF.LoginFlag = False
                RegisterMsgbox(tmpNewRegister_Return.stratus)
            End If
        ElseIf tmpNewRegister_Return.stratus = "255" Then

            ' From here the variable holds the update-login result code, not hardware info. "0"
            ' counts as success and any other value is passed to RegisterMsgbox.
            tmpSelfActivationInfo = SAPI.API_UpdateLogin(New_ID.Trim, New_PWD.Trim, New_ID.Trim)
            If tmpSelfActivationInfo = "0" Then
                '>> 0 AND 210 註冊成功，但是發開一封嗶嗶要驗證的mail.(210應該就是這樣)
                PF.PopNewPopWindows = PF.GetWording("Form_remind_verification", True)
            Else
                RegisterMsgbox(tmpSelfActivationInfo)
            End If
        ElseIf tmpNewRegister_Return.stratus = "256" Then
            tmp_ProvisonInfo.IgnoreHardwareData = True
            tmpNewRegister_Return = SAPI.API_NewRegister(tmp_ProvisonInfo, PF.LanguageSetCheck_ForServer, New_ID.Trim, New_PWD.Trim, newUserInfo, "1", "", "")
            If tmpNewRegister_Return.stratus = "0" Then
                '>> 0 AND 210 註冊成功，但是發開一封嗶嗶要驗證的mail.(210應該就是這樣)
                PF.PopNewPopWindows = PF.GetWording("Form_remind_verification", True)
            Else
                PF.LoginFlag = False
                RegisterMsgbox(tmpNewRegister_Return.stratus)
            End If
        Else
            PF.LoginFlag = False
            RegisterMsgbox(tmpNewRegister_Return.stratus)
        End If

    End Function

    ''' <summary>
    ''' Maps a server status code to a localized message and shows it in a box titled with the form
    ''' text. "0" leaves the message empty, so nothing is shown. An unlisted code uses a generic
    ''' text with %value% replaced, so "299" appears inside the message as 299.
    ''' </summary>
    Private Sub RegisterMsgbox(ByVal ReturnStatus As String)
        Dim msg As String = ""
        If ReturnStatus = "0" Then
        ElseIf ReturnStatus = "211" Then
            msg = PF.GetWording("dialog_login_fail_empty_msg", True)
        ElseIf ReturnStatus = "213" Then
            msg = PF.GetWording("Dialogue_not_valid_email_format", True)
        ElseIf ReturnStatus = "221" Then
            msg = PF.GetWording("dialog_login_fail_empty_msg", True)
        ElseIf ReturnStatus = "231" Then
            msg = PF.GetWording("dialog_login_fail_empty_msg", True)
        ElseIf ReturnStatus = "233" Then
            msg = PF.GetWording("Dialogue_not_valid_email_format", True)
        ElseIf ReturnStatus = "234" Then
            msg = PF.GetWording("dialog_common_ID_repeat", True)
        Else
            msg = PF.GetWording("Form_register_fail_with_identify", True).Replace("%value%", ReturnStatus)
        End If

        If msg <> "" Then
            MsgBox(msg, MsgBoxStyle.OkOnly, Me.Text)
        End If

    End Sub

    ''' <summary>
    ''' Advances only when the current page passes its check. Moving from page 0 to page 1 with no
    ''' stored user ID also requires internet access; otherwise nowStep is set back and the same
    ''' page stays.
    ''' </summary>
    Private Sub PictureBox_Next_Click(sender As Object, e As System.EventArgs) Handles PictureBox_Next.Click
        Try
            If NextClickHandle() = True Then
                nowStep = nowStep + 1

                If nowStep = 1 AndAlso PF.USERID.Length = 0 AndAlso PF.IsConnectionToWWW() = False Then
                    MsgBox(PF.GetWording("Msg_neterror_checkconn", True), MsgBoxStyle.OkOnly, PF.GetWording("BrivetixStorageNewName", True))
                    nowStep = nowStep - 1
                    Return
                End If

                LoadStep()
            End If
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Back is not checked here. Load_Step1 disables the arrow on the intro page, and LoadStep
    ''' treats any value at or below 0 as the intro page.
    ''' </summary>
    Private Sub PictureBox_Last_Click(sender As Object, e As System.EventArgs) Handles PictureBox_Last.Click
        nowStep = nowStep - 1
        LoadStep()
    End Sub

    ''' <summary>
    ''' Checks the page currently shown, using nowStep before Next increments it. Pages other than 1
    ''' and 5 always pass. On page 5 it either checks new-account input and registers through
    ''' GetNewAccount, or logs in with the existing-account fields; it returns True only when the
    ''' login ends with "0".
    ''' </summary>
    Private Function NextClickHandle() As Boolean
        NextClickHandle = False

        If nowStep = 1 Then '第一步要顯示backup路徑是否有，有的話可以前往下一步表單
            Try
                If CheckBox_MyDoc.Checked = True Then
                    NextClickHandle = True
                End If
                If CheckBox_Desktop.Checked = True Then
                    NextClickHandle = True
                End If
                If CheckBox_UserSelect.Checked = True Then
                    If IO.Directory.Exists(TextBox_UserSelect.Text.Trim) = True Then
                        NextClickHandle = True
                    ElseIf IO.File.Exists(TextBox_UserSelect.Text.Trim) = True Then
                        NextClickHandle = True
                    End If
                End If
                If CheckBox_OldDBSetting.Checked = True Then
                    NextClickHandle = True
                End If
            Catch ex As Exception

            End Try

            Try
                NextClickHandle = True
            Catch ex As Exception

            End Try
        ElseIf nowStep = 5 Then

            ' The username is trimmed in the box itself, so the later checks and the Login calls
            ' all see the same text.
            TextBox_Username.Text = TextBox_Username.Text.Trim

            '================================================================================================================================
            '==================================註冊=========================================================================================
            '================================================================================================================================
            '先檢查需要註冊使用者已經輸入正確的資料
            If RadioButton_GetNewAccount.Checked Then
                Dim tmpString As String = ""
                If TextBox_Username.Text.Length < 3 Then
                    tmpString = CStr(IIf(tmpString = "", "", tmpString & vbCrLf) & PF.GetWording("FormSetAccountInfo_emailMsg", True))
                Else
                    If TextBox_Username.Text.Trim.IndexOf("@") <= 1 Then
                        tmpString = CStr(IIf(tmpString = "", "", tmpString & vbCrLf) & PF.GetWording("FormSetAccountInfo_emailMsg", True))
                    Else
                        If Trim(TextBox_Username.Text.Trim.Split("@").GetValue(1)).IndexOf(".") <= 0 Then
                            tmpString = CStr(IIf(tmpString = "", "", tmpString & vbCrLf) & PF.GetWording("FormSetAccountInfo_emailMsg", True))
                        End If
                    End If
                End If
                ' Each failed rule adds its message on a new line, so one box lists every problem
                ' at once. The password must be at least 8 characters long and must match the
                ' confirmation box.
                If TextBox_Password.Text.Length < 8 Then
                    tmpString = CStr(IIf(tmpString = "", "", tmpString & vbCrLf) & PF.GetWording("FormSetAccountInfo_Label_Help7", True))
                End If
                If TextBox_Password.Text.Trim <> TextBox_EmailConfirm.Text.Trim Then
                    tmpString = CStr(IIf(tmpString = "", "", tmpString & vbCrLf) & PF.GetWording("FormSetAccountInfo_pwdMsg", True))
                End If

                If tmpString <> "" Then
                    MsgBox(tmpString, MsgBoxStyle.OkOnly, PF.GetWording("BrivetixStorageNewName", True))
                    NextClickHandle = False
                    Return NextClickHandle
                End If
                '再判斷email已經是可行的
                NextClickHandle = GetNewAccount()
            ElseIf RadioButton_HadAccount.Checked Then
                ' On the existing-account path, an empty field only shows a message and leaves the
                ' result False.
                If TextBox_Username.Text.Trim = "" Or TextBox_Password.Text.Trim = "" Then
                    MsgBox(PF.GetWording("FormLogin_Label_Loginfail", True), MsgBoxStyle.OkOnly, AP_Name)
                Else
                    '有輸入正確才可以前進
                    If TextBox_OTP.Visible = True Then
                        ' The OTP box becomes visible only after a login returned "504", so a code
                        ' is sent only once the server has asked for one.
                        Me.LoginFailState = Login(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim, TextBox_OTP.Text)
                    Else
                        Me.LoginFailState = Login(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim)
                    End If
                    ' A "252" reply offers to resend the verification email. After each
                    ' confirmation the login is retried, until another code comes back or the user
                    ' declines. Any other failure redraws the login panel for the new
                    ' LoginFailState and keeps the page.
                    If Me.LoginFailState = "0" Then
                        '0是資料正確，準備push資料上去
                        NextClickHandle = True
                    ElseIf LoginFailState = "252" Then
                        '未註冊無法登入，要出現ReSend mail
                        '此時的回傳值顯示登入失敗，要顯示resendemail
                        If PF.ShowReSendEmailDialog(TextBox_Username.Text.Trim, SAPI) Then
                            If TextBox_OTP.Visible = True Then
                                Me.LoginFailState = Login(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim, TextBox_OTP.Text)
                            Else
                                Me.LoginFailState = Login(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim)
                            End If
                            While LoginFailState = "252"
                                If Not PF.ShowReSendEmailDialog(TextBox_Username.Text.Trim, SAPI) Then
                                    Exit While
                                End If
                                If TextBox_OTP.Visible = True Then
                                    Me.LoginFailState = Login(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim, TextBox_OTP.Text)
                                Else
                                    Me.LoginFailState = Login(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim)
                                End If
                            End While
                        End If

                        If Me.LoginFailState = "0" Then
                            NextClickHandle = True
                        Else
                            NextClickHandle = False
                        End If
                    Else
                        ChangeLoginView()
                        NextClickHandle = False
                    End If
                End If
            End If
        Else
            NextClickHandle = True
        End If
    End Function

    ''' <summary>
    ''' Waits for the automatic-account check before registering. Each of up to six passes either
    ''' starts the check thread or sleeps a second while it runs, and the loop ends early once
    ''' IsAutoAccount is 0 or 1. If the value is still -1 afterwards, registration is not attempted.
    ''' </summary>
    Private Function GetNewAccount() As Boolean

        Dim tryCount As Integer = 0
        Do
            If IsAutoAccount = -1 Then
                RunAutoAccountCheckThread()
            Else
                If IsAutoAccount >= 0 Then
                    Exit Do
                End If
            End If
            tryCount = tryCount + 1
        Loop While tryCount <= 5

        If IsAutoAccount = -1 Then
            Return False
        End If

        ' After a successful registration the credentials are stored as "Encrypt:" plus a double
        ' encryption: first with an empty key, then with the PC ID. LoadStep reverses this in the
        ' opposite order.
        If SAPI.NewRegister(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim, Me.Text) Then
            Dim tmpCRijndael As New obsaZaDLL.CRijndael
            Dim hashKey As String = PF.GetPC_ID

            PF.USERID = "Encrypt:" & tmpCRijndael.StringEncrypt(tmpCRijndael.StringEncrypt(TextBox_Username.Text.Trim(), ""), hashKey)
            PF.userPassword = "Encrypt:" & tmpCRijndael.StringEncrypt(tmpCRijndael.StringEncrypt(TextBox_Password.Text.Trim(), ""), hashKey)
            tmpCRijndael = Nothing

            ' Logs in straight away. A "252" reply leads to the same resend-and-retry loop as the
            ' existing-account path, and the method returns True only when the final code is "0".
            Me.LoginFailState = Login(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim)
            If Me.LoginFailState = "0" Then

            ElseIf LoginFailState = "252" Then
                If PF.ShowReSendEmailDialog(TextBox_Username.Text.Trim, SAPI) = True Then

                    Me.LoginFailState = Login(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim)
                    While LoginFailState = "252"
                        If Not PF.ShowReSendEmailDialog(TextBox_Username.Text.Trim, SAPI) Then
                            Exit While
                        End If
                        '註冊完馬上登入一定會失敗
                        Me.LoginFailState = Login(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim)
                    End While
                End If
            End If

            If LoginFailState = "0" Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Copies every value of one current-user registry key to another, then recurses into each
    ''' subkey. Child paths are built with a single backslash, so "A" and "A\" both give "A\x" for
    ''' subkey x. CreateSubKey creates missing keys on both sides, so an absent source copies
    ''' nothing.
    ''' </summary>
    Private Sub CopyRegKeyAToB(ByVal RegA As String, ByVal RegB As String)
        Dim KeyA As RegistryKey = Registry.CurrentUser.CreateSubKey(RegA, RegistryKeyPermissionCheck.ReadWriteSubTree)
        Dim KeyB As RegistryKey = Registry.CurrentUser.CreateSubKey(RegB, RegistryKeyPermissionCheck.ReadWriteSubTree)
        Dim DPath() As String = KeyA.GetValueNames
        Dim Result As Integer
        For Result = 0 To DPath.Length - 1
            KeyB.SetValue(DPath(Result), KeyA.GetValue(DPath(Result)))
        Next
        KeyB = Nothing

        Dim DPath2() As String = KeyA.GetSubKeyNames
        KeyA = Nothing
        For Result = 0 To DPath2.Length - 1
            CopyRegKeyAToB(IIf(RegA.EndsWith("\"), RegA & DPath2(Result), RegA & "\" & DPath2(Result)), IIf(RegB.EndsWith("\"), RegB & DPath2(Result), RegB & "\" & DPath2(Result)))
        Next
    End Sub
    ''' <summary>
    ''' 儲存這個wizard的選擇
    ''' </summary>
    ''' <returns>True：有有效的前回設定。 False 為尚無有效未回設定</returns>
    ''' <remarks></remarks>
    Private Function SaveBackupSetting() As Boolean

        ' Returns True when Skip is chosen or when at least one rule call was made, and False if
        ' no chosen source was usable. An exception stops further rules from being added but keeps
        ' those added before it.
        SaveBackupSetting = False

        If RadioButton_Skip.Checked = True Then
            SaveBackupSetting = True
        End If

        Try
            If RadioButton_Skip.Checked = False Then
                If CheckBox_MyDoc.Checked = True Then
                    SaveBackupSetting = True
                    PF.Backup_AddRule(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments))
                End If
                If CheckBox_Desktop.Checked = True Then
                    SaveBackupSetting = True
                    PF.Backup_AddRule(Environment.GetFolderPath(Environment.SpecialFolder.Desktop))
                End If
                ' A typed path becomes a rule only if it still exists as a folder or a file at
                ' save time.
                If CheckBox_UserSelect.Checked = True Then
                    If System.IO.Directory.Exists(TextBox_UserSelect.Text.Trim) Or System.IO.File.Exists(TextBox_UserSelect.Text.Trim) Then
                        SaveBackupSetting = True
                        PF.Backup_AddRule(TextBox_UserSelect.Text.Trim)
                    End If
                End If

                ' Rules from the old database are re-added one by one, and a failure on one rule
                ' is ignored. The old database file is then deleted, so the rule list comes back
                ' empty and Load_Step2 hides this option on later runs.
                If CheckBox_OldDBSetting.Checked = True Then
                    System.Threading.Thread.Sleep(1)

                    Dim RuleList As SortedList = Backup_GetRuleListFromRuletable()
                    Try
                        If Not RuleList Is Nothing AndAlso RuleList.Count > 0 Then
                            For i As Integer = 0 To RuleList.Count - 1
                                System.Threading.Thread.Sleep(1)
                                Try
                                    PF.Backup_AddRule(CStr(RuleList.GetByIndex(i)))
                                Catch ex As Exception
                                End Try
                            Next
                        End If
                    Catch ex As Exception
                    End Try

                    '再把舊的DB刪除
                    System.IO.File.Delete(PF.TempFolder & "client.db")

                End If


            End If
        Catch ex As Exception

        End Try

        Return SaveBackupSetting

    End Function


    ''' <summary>
    ''' Enables or disables Next on the folder page. tmpHasError is True when there is something
    ''' valid to proceed with: a checked standard folder, an existing custom path, the old-database
    ''' option, stored rules for a present user ID, or Skip.
    ''' </summary>
    Private Sub CheckBackSetup()
        Dim tmpHasError As Boolean = False

        Try
            If CheckBox_MyDoc.Checked = True Then
                tmpHasError = True
            End If
            If CheckBox_Desktop.Checked = True Then
                tmpHasError = True
            End If
            If CheckBox_UserSelect.Checked = True Then
                If System.IO.Directory.Exists(TextBox_UserSelect.Text.Trim) = True Then
                    tmpHasError = True
                ElseIf System.IO.File.Exists(TextBox_UserSelect.Text.Trim) = True Then
                    tmpHasError = True
                End If
            End If
            If CheckBox_OldDBSetting.Checked = True Then
                tmpHasError = True
            End If
        Catch ex As Exception

        End Try

        Try
            '檢查有無任務存在，有的話要出現可下一步的畫面
            If PF.GetUID.Trim <> "" Then
                Try

                    If PF.Backup_GetRuleListFromRuletable.Count > 0 Then
                        tmpHasError = True
                    End If
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception

        End Try

        If RadioButton_Skip.Checked Then
            tmpHasError = True
        End If

        PictureBox_Next.Enabled = tmpHasError
        If PictureBox_Next.Enabled Then
            PictureBox_Next.Image = My.Resources.arrow_r
        Else
            PictureBox_Next.Image = My.Resources.arrow_r_disable
        End If

    End Sub
    ''' <summary>
    ''' Every change to the folder choices re-evaluates whether Next is enabled.
    ''' </summary>
    Private Sub CheckBox_MyDoc_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles CheckBox_MyDoc.CheckedChanged
        CheckBackSetup()
    End Sub
    Private Sub CheckBox_Desktop_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles CheckBox_Desktop.CheckedChanged
        CheckBackSetup()
    End Sub
    Private Sub CheckBox_UserSelect_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles CheckBox_UserSelect.CheckedChanged
        CheckBackSetup()
    End Sub


    Private Sub TextBox_UserSelect_TextChanged(sender As System.Object, e As System.EventArgs) Handles TextBox_UserSelect.TextChanged
        CheckBackSetup()
    End Sub

    ''' <summary>
    ''' Opens the folder picker for the custom source. A cancelled dialog leaves the path empty, and
    ''' paths of three characters or fewer, such as a drive root like C:\, are also discarded. A
    ''' folder for which CheckFolderIsSync returns True is refused with a message. An accepted
    ''' folder fills the text box and checks its box, whose change handlers then refresh Next.
    ''' </summary>
    Private Sub Button_UserSelect_Click(sender As System.Object, e As System.EventArgs) Handles Button_UserSelect.Click

        Dim tmpValue As String = ""
        If FolderBrowserDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            tmpValue = FolderBrowserDialog1.SelectedPath
        End If
        If tmpValue.Trim.Length <= 3 Then
            tmpValue = ""
        End If

        If PF.CheckFolderIsSync(tmpValue) Then
            MsgBox(PF.GetWording("Msg_SyncItemCanNotBackup", True), MsgBoxStyle.OkOnly, AP_Name)
            Return
        End If

        If System.IO.Directory.Exists(tmpValue) Or System.IO.File.Exists(tmpValue) Then
            TextBox_UserSelect.Text = tmpValue
            CheckBox_UserSelect.Checked = True
        End If
    End Sub

    ''' <summary>
    ''' Shows the page for nowStep. The login poll timer is stopped first, so it runs only while the
    ''' login page is up; Load_StepLogin restarts it.
    ''' </summary>
    Private Sub LoadStep()
        Try
            If LoginCheckTimer IsNot Nothing Then
                LoginCheckTimer.Stop()
            End If
        Catch ex As Exception
        End Try

        If nowStep <= 0 Then
            Load_Step1()
        ElseIf nowStep = 1 Then
            Load_Step2()
            CheckBackSetup()
        ElseIf nowStep = 2 Then
            Load_Step3()
        ElseIf nowStep = 3 Then
            Load_Step4()
        ElseIf nowStep = 4 Then
            Load_Step5()
        ElseIf nowStep = 5 Then
            ' Page 5 first looks at the stored credentials. Values with the "Encrypt:" prefix are
            ' decrypted with the PC ID and then with the empty key, which reverses GetNewAccount.
            ' If both are non-empty and the ID does not start with "@@", the user is already
            ' signed in and the wizard ends without showing the login page.
            Dim tmpCRijndael As New obsaZaDLL.CRijndael
            Dim UID As String = ""
            Dim UPW As String = ""
            Dim HashKey As String = PF.GetPC_ID
            UID = PF.USERID
            UPW = PF.userPassword


            If UID.Split(":").GetValue(0) = "Encrypt" Then
                UID = tmpCRijndael.StringDecrypt(tmpCRijndael.StringDecrypt(UID.Split(":").GetValue(1), HashKey), "")
            End If
            If UPW.Split(":").GetValue(0) = "Encrypt" Then
                UPW = tmpCRijndael.StringDecrypt(tmpCRijndael.StringDecrypt(UPW.Split(":").GetValue(1), HashKey), "")
            End If

            If UID.Length > 0 And UPW.Length > 0 And UID.StartsWith("@@") = False Then
                LeaveWizard()
            Else

                ' An automatic account whose ID starts with "@@" sets IsAutoAccount to 1 before
                ' the login page is shown.
                If AutoAccount_UID.StartsWith("@@") = True Then
                    UID = AutoAccount_UID
                    UPW = AutoAccount_PWD
                    IsAutoAccount = 1
                End If
                Load_StepLogin()
                '輸入資料時檢查
                CheckLoginForm()
            End If

        Else
            ' Any nowStep above 5, which Next reaches from the login page, finishes the wizard.
            LeaveWizard()
        End If
    End Sub

    ''' <summary>
    ''' Applies the wizard's results. Each action is wrapped separately, so one failure does not
    ''' stop the others. Rules are saved before the backup service is enabled and started and before
    ''' the rule database is flagged for reload. Setting DialogResult closes the form when it was
    ''' shown with ShowDialog.
    ''' </summary>
    Private Sub LeaveWizard()
        Try
            SaveBackupSetting()
        Catch ex As Exception

        End Try

        Try
            PF.Backup_Enable = True
        Catch ex As Exception

        End Try
        Try
            PF.RunBackupService(True)
        Catch ex As Exception
        End Try
        Try
            PF.Backup_DBNeedReload = True
        Catch ex As Exception

        End Try
        Try
            PF.SetFunctionWizardHadRun(RegKey_Name, AP_Name, "")
        Catch ex As Exception

        End Try

        Try
            PF.IsAgreeService = True
        Catch ex As Exception

        End Try
        DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    ''' <summary>
    ''' Runs when the server reported an automatic account and the user chose to use it. It stores
    ''' that account's ID and password in the same double-encrypted "Encrypt:" format that manual
    ''' registrations use.
    ''' </summary>
    Private Sub CheckAutoAccount()
        '自動帳號的ID要再建立
        If Me.IsAutoAccount = 1 And Me.CheckBox_JustUseIt.Checked = True Then
            Dim tmpCRijndael As New obsaZaDLL.CRijndael
            Dim hashKey As String = PF.GetPC_ID

            PF.USERID = "Encrypt:" & tmpCRijndael.StringEncrypt(tmpCRijndael.StringEncrypt(Me.AutoAccount_UID, ""), hashKey)

            PF.userPassword = "Encrypt:" & tmpCRijndael.StringEncrypt(tmpCRijndael.StringEncrypt(Me.AutoAccount_PWD, ""), hashKey)

            tmpCRijndael = Nothing

        End If
    End Sub

    ''' <summary>
    ''' Intro page. Back is disabled here, which keeps the arrow from taking nowStep below 0.
    ''' </summary>
    Private Sub Load_Step1()
        PictureBox_Close.Visible = True
        Me.BackgroundImage = My.Resources.guide_step1_bg

        Label_Title.Text = PF.GetWording("Backup_guide_step1_title", True)

        '顯示說明文字
        '--------------------------------------
        RichTextBox_Text.Text = PF.GetWording("Backup_guide_step1_text", True)
        RichTextBox_Text.Location = New Point(45, 140)
        RichTextBox_Text.Visible = True
        Panel_Step2.Visible = False
        Panel_Step3.Visible = False
        Panel_Step4.Visible = False
        Panel_Login.Visible = False

        PictureBox_Last.Enabled = False
        PictureBox_Last.Image = My.Resources.arrow_l_disable
        PictureBox_Next.Enabled = True
        PictureBox_Next.Image = My.Resources.arrow_r

        Panel_Step5.Visible = False


    End Sub

    ''' <summary>
    ''' Folder choice page. Every visit resets the standard choices. The old-database option is
    ''' shown and pre-checked only when the old rule table has rows. A path from
    ''' Backup_PathUserAddFromMouseRight is pre-filled and checked if it exists.
    ''' </summary>
    Private Sub Load_Step2()
        PictureBox_Close.Visible = True
        Me.BackgroundImage = My.Resources.guide_step2_bg

        Label_Title.Text = PF.GetWording("Backup_guide_step2_title", True)
        Label_Title.Visible = True
        RichTextBox_Text.Text = ""
        RichTextBox_Text.Visible = False
        RichTextBox_Text.Location = New Point(Me.Width - 1, Me.Height - 1)
        Panel_Step2.Location = New Point(50, 145)
        Label_Step2_Des1.Text = PF.GetWording("Backup_guide_step2_text1", True)
        Label_Step2_Des2.Text = PF.GetWording("Backup_guide_step2_text2", True)

        RadioButton_Skip.Text = PF.GetWording("Button_Skip", True)
        CheckBox_OldDBSetting.Text = PF.GetWording("Backup_guide_step2_text3", True)

        If Backup_GetRuleListFromRuletable.Count > 0 Then
            CheckBox_OldDBSetting.Visible = True
            CheckBox_OldDBSetting.Checked = True
        Else
            CheckBox_OldDBSetting.Visible = False
            CheckBox_OldDBSetting.Checked = False
        End If

        CheckBox_Desktop.Checked = False
        CheckBox_MyDoc.Checked = False
        CheckBox_UserSelect.Checked = False

        Panel_Step3.Visible = False
        Panel_Step4.Visible = False

        CheckBox_Desktop.Text = PF.GetWording("lb_backup_first_setting_desktop", True)
        CheckBox_MyDoc.Text = PF.GetWording("lb_backup_first_setting_document", True)
        Dim tmpPath As String = PF.Backup_PathUserAddFromMouseRight

        If System.IO.File.Exists(tmpPath) = True Or System.IO.Directory.Exists(tmpPath) = True Then
            TextBox_UserSelect.Text = tmpPath
            CheckBox_UserSelect.Checked = True
        End If

        Panel_Step2.Visible = True
        Panel_Login.Visible = False


        PictureBox_Last.Enabled = True
        PictureBox_Last.Image = My.Resources.arrow_l

        ' Next starts disabled unless Skip is checked. LoadStep then calls CheckBackSetup, which
        ' sets the button from the actual choices.
        If RadioButton_Skip.Checked Then
            PictureBox_Next.Enabled = True
            PictureBox_Next.Image = My.Resources.arrow_r
        Else
            PictureBox_Next.Enabled = False
            PictureBox_Next.Image = My.Resources.arrow_r_disable
        End If

        Panel_Step5.Visible = False
    End Sub

    Private Sub Load_Step3()
        PictureBox_Close.Visible = True
        Me.BackgroundImage = My.Resources.guide_step3_bg

        Label_Title.Text = PF.GetWording("Backup_guide_step3_title", True)
        Label_Title.Visible = True
        ' Pages 3 to 5 move the intro text box to the form's bottom-right corner, so it is out of
        ' the way whatever its Visible state.
        RichTextBox_Text.Location = New Point(Me.Width - 1, Me.Height - 1)
        Panel_Step2.Visible = False

        Label_Title.Text = PF.GetWording("Backup_guide_step3_title", True)
        Label_Step3_Info.Text = PF.GetWording("Backup_guide_step3_info1", True)
        Label_Step3_info2.Text = PF.GetWording("Backup_guide_step3_info2", True)
        Label_Step3_info3.Text = PF.GetWording("Backup_guide_step3_info3", True)

        Panel_Step3.Location = New Point(45, 140)
        Panel_Step3.Visible = True

        PictureBox_Last.Enabled = True
        PictureBox_Last.Image = My.Resources.arrow_l
        PictureBox_Next.Enabled = True
        PictureBox_Next.Image = My.Resources.arrow_r

        Panel_Step4.Visible = False
        Panel_Step5.Visible = False
        Panel_Login.Visible = False


    End Sub

    ''' <summary>
    ''' Page 4 reuses the step 3 background. The Japanese picture is loaded only when the language
    ''' setting is "ja-jp"; otherwise the picture is left as it is.
    ''' </summary>
    Private Sub Load_Step4()
        PictureBox_Close.Visible = True
        Me.BackgroundImage = My.Resources.guide_step3_bg
        RichTextBox_Text.Location = New Point(Me.Width - 1, Me.Height - 1)

        Label_Title.Text = PF.GetWording("Backup_guide_step4_title", True)
        Label_Title.Visible = True
        Panel_Step2.Visible = False
        Panel_Step3.Visible = False
        Panel_Step4.Location = New Point(46, 132)
        Label_Step4_Info.Text = PF.GetWording("Backup_guide_step4_info1", True)

        If PF.GetLanguageSet = "ja-jp" Then
            PictureBox2.Image = My.Resources.backup_step4_photo_jp
        End If

        Panel_Step4.Visible = True

        PictureBox_Last.Enabled = True
        PictureBox_Last.Image = My.Resources.arrow_l
        PictureBox_Next.Enabled = True
        PictureBox_Next.Image = My.Resources.arrow_r

        Panel_Step5.Visible = False
        Panel_Login.Visible = False


    End Sub

    ''' <summary>
    ''' Last information page before login; like page 4, it reuses the step 3 background.
    ''' </summary>
    Private Sub Load_Step5()
        PictureBox_Close.Visible = True
        Me.BackgroundImage = My.Resources.guide_step3_bg
        RichTextBox_Text.Location = New Point(Me.Width - 1, Me.Height - 1)

        Label_Title.Text = PF.GetWording("Backup_guide_step5_title", True)
        Label_Title.Visible = True
        Panel_Step2.Visible = False
        Panel_Step3.Visible = False
        Panel_Step4.Visible = False
        Panel_Step5.Location = New Point(46, 132)
        Label_Step5_Info.Text = PF.GetWording("Backup_guide_step5_text", True)

        Panel_Step5.Visible = True

        PictureBox_Last.Enabled = True
        PictureBox_Last.Image = My.Resources.arrow_l
        PictureBox_Next.Enabled = True
        PictureBox_Next.Image = My.Resources.arrow_r

        Panel_Login.Visible = False
    End Sub


    '===============
    '自動帳號用
    Public IsAutoAccount As Integer = -1
    ''' <summary>
    ''' Filled by CheckMBState on the background thread and read on the UI thread. IsAutoAccount is
    ''' -1 while unknown, 0 when the server gave a non-automatic state and 1 when an automatic
    ''' account exists.
    ''' </summary>
    Public AutoAccount_UID As String = ""
    Public AutoAccount_PWD As String = ""

    ''' <summary>
    ''' Login page. The terms checkbox and the agreement text appear only in new-account mode. The
    ''' poll timer is created once, using LoginCheckTimerInterval, and started each time this page
    ''' loads, so credentials stored while the page is open end the wizard through
    ''' LoginCheckTimer_Tick.
    ''' </summary>
    Private Sub Load_StepLogin()
        PictureBox_Close.Visible = True
        Label_Title.Text = PF.GetWording("Guide_stepLogin_title", True)
        Label_Title.Visible = True
        RichTextBox_Text.Location = New Point(Me.Width - 1, Me.Height - 1)
        RichTextBox_Text.Text = ""
        RichTextBox_Text.Visible = False
        Label_Step2_Des1.Text = ""
        Label_Step2_Des2.Text = ""
        Panel_Step2.Visible = False
        Panel_Step3.Visible = False
        Panel_Step4.Visible = False
        Panel_Step5.Visible = False
        Panel_Login.Location = New Point(40, 150)

        RadioButton_HadAccount.Text = PF.GetWording("Guide_stepLogin_Login", True)
        RadioButton_GetNewAccount.Text = PF.GetWording("Guide_stepLogin_GetAccount", True)
        Label_Username.Text = PF.GetWording("Form_register_WebStorage_ID", True)
        Label_Username.Text = PF.GetWording("TabPage_AccountInfo_accountname", True)
        Label_Password.Text = PF.GetWording("Guide_stepLogin_password", True)
        Label_EmailConfirm.Text = PF.GetWording("Form_register_confirm_password", True)
        Label_Email.Text = PF.GetWording("Guide_stepLogin_Email", True)
        CheckBox_TermsOfUse.Text = PF.GetWording("I_accept_eula", True)
        TextBox_ArgeeService.Text = PF.GetWording("Guide_stepLogin_ArgeeText", True)
        Label_OTP.Text = PF.GetWording("otp.entersecucode", True)
        Panel_Login.Visible = True


        PictureBox_Last.Enabled = True
        PictureBox_Last.Image = My.Resources.arrow_l
        PictureBox_Last.Visible = True
        PictureBox_Next.Enabled = True
        PictureBox_Next.Image = My.Resources.arrow_r
        PictureBox_Next.Visible = True


        CheckBox_TermsOfUse.Visible = False
        TextBox_ArgeeService.Visible = False
        '這兩個東西在get new account才會顯示

        If RadioButton_GetNewAccount.Checked Then
            CheckBox_TermsOfUse.Visible = True
            TextBox_ArgeeService.Visible = True
        End If

        Try
            If LoginCheckTimer Is Nothing Then
                LoginCheckTimer = New System.Windows.Forms.Timer
                LoginCheckTimer.Interval = PF.LoginCheckTimerInterval
                LoginCheckTimer.Enabled = True
            End If

            LoginCheckTimer.Start()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Requests a session token for the given credentials and returns the server result code, where
    ''' "0" means success. Any previous token is released first. An empty ID or password returns an
    ''' empty string without contacting the server, and callers treat that as a failure. A "504"
    ''' with no OTP typed shows no message, so the OTP field can be offered instead.
    ''' </summary>
    Private Function Login(inUserId As String, inUserPwd As String, Optional ByVal OTP As String = "") As String
        Dim returnvalue As String = ""
        Try
            Dim logined As Boolean = False

            If SAPI.IsConnected = True Then
                SAPI.API_ReleaseToken()
            End If

            If inUserId.Trim = "" Or inUserPwd.Trim = "" Then
                Return returnvalue
            End If

            Try
                SAPI.NowUserID = inUserId
                SAPI.NowUserPassword = inUserPwd
            Catch ex As Exception
            End Try

            PF.debugLog(obsaZaDLL.PublicFunction.debugType.Access, My.Application.Info.AssemblyName & " Login UserID:" & SAPI.NowUserID)

            returnvalue = SAPI.API_RequestToken_New(OTP, True)
            If returnvalue.Trim = "0" Then
                Me.LoginFailState = ""
                PF.LoginFlag = True
            Else
                ' Messages are shown only while the network is available: one for a server error,
                ' and one for a rejected OTP when a code was typed. The other failures are only
                ' logged.
                If My.Computer.Network.IsAvailable Then
                    If SAPI.RequestTokenServerError Then
                        PF.debugLog(obsaZaDLL.PublicFunction.debugType.Msgbox, My.Application.Info.AssemblyName & " Login Server Error.")
                        MsgBox(PF.GetWording("Msg_NotConnection", True), MsgBoxStyle.OkOnly, AP_Name)
                    Else
                        If returnvalue = "504" Then
                            PF.debugLog(obsaZaDLL.PublicFunction.debugType.Msgbox, My.Application.Info.AssemblyName & " Login OTP Need.")
                            If OTP.Trim <> "" Then
                                MsgBox(PF.GetWording("otp.authfail", True), MsgBoxStyle.OkOnly, AP_Name)
                            End If
                        Else
                            If returnvalue = "252" Then
                                PF.debugLog(obsaZaDLL.PublicFunction.debugType.Msgbox, My.Application.Info.AssemblyName & " Need Check Email.")
                            Else
                                PF.debugLog(obsaZaDLL.PublicFunction.debugType.Msgbox, My.Application.Info.AssemblyName & " Login UID/PWD Error.")
                            End If
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' The exception is logged and the code obtained so far, possibly empty, is returned.
            PF.debugLog(obsaZaDLL.PublicFunction.debugType.Msgbox, My.Application.Info.AssemblyName & " Login Err:" & ex.Message)
        End Try

        ' Agreement to the service is recorded whenever a connection exists after the attempt,
        ' whatever code was returned.
        If SAPI.IsConnected Then
            '符合登入的話才表示接受eula
            PF.IsAgreeService = True
        End If

        Return returnvalue
    End Function

    ''' <summary>
    ''' Live validation for the login page: it colours labels red or black and decides whether Next
    ''' is enabled. In existing-account mode, Next needs a username of at least three characters and
    ''' a non-empty password. In new-account mode, the field checks only set colours and Next
    ''' follows the terms checkbox; the strict checks run later in NextClickHandle.
    ''' </summary>
    Private Sub CheckLoginForm()
        If RadioButton_HadAccount.Checked Then

            Label_Username.ForeColor = Color.Black
            Label_Password.ForeColor = Color.Black
            Label_Email.ForeColor = Color.Black
            Label_EmailConfirm.ForeColor = Color.Black
            TextBox_Username.ForeColor = Color.Black
            TextBox_Password.ForeColor = Color.Black
        Else
            '顯示狀況
            If TextBox_Username.Text.Length < 3 Then
                Label_Username.ForeColor = Color.Red
            Else
                Label_Username.ForeColor = Color.Black
            End If
            If TextBox_Password.Text.Length < 8 Then
                Label_Password.ForeColor = Color.Red
            Else
                Label_Password.ForeColor = Color.Black
            End If

            If TextBox_Username.Text.Trim.IndexOf("@") > 1 Then
                Dim tmpIndex As Integer = TextBox_Username.Text.Trim.IndexOf(".", TextBox_Username.Text.Trim.IndexOf("@"))
                If tmpIndex > 0 And tmpIndex < TextBox_Username.Text.Trim.Length - 1 Then
                    TextBox_Username.ForeColor = Color.Black
                    Label_Username.ForeColor = Color.Black
                Else
                    TextBox_Username.ForeColor = Color.Red
                    Label_Username.ForeColor = Color.Red
                End If

            Else
                TextBox_Username.ForeColor = Color.Red
                Label_Username.ForeColor = Color.Red

            End If

            '只有email需要密碼輸入兩次，是檢查兩個輸入的密碼要一樣
            If TextBox_Password.Text.Trim = TextBox_EmailConfirm.Text.Trim And TextBox_EmailConfirm.Text.Trim.Length > 0 Then
                Label_EmailConfirm.ForeColor = Color.Black
            Else
                Label_EmailConfirm.ForeColor = Color.Red
            End If
        End If

        Dim tmpGoForward As Boolean = False

        If RadioButton_HadAccount.Checked Then
            If TextBox_Username.Text.Trim = "" Or TextBox_Password.Text.Trim = "" Then
                tmpGoForward = False
            Else
                If TextBox_Username.Text.Trim.Length < 3 Then
                    tmpGoForward = False
                ElseIf TextBox_Password.Text.Trim.Length < 1 Then
                    tmpGoForward = False
                Else
                    tmpGoForward = True
                End If

            End If
        Else
            '輸入都是空白時 
            If TextBox_Username.Text.Trim = "" Or TextBox_Password.Text.Trim = "" Or TextBox_EmailConfirm.Text.Trim = "" Then
                tmpGoForward = False
            ElseIf TextBox_Password.Text.Trim <> TextBox_EmailConfirm.Text.Trim Then
                '密碼不一樣
                tmpGoForward = False
            ElseIf TextBox_Username.Text.Trim.Length < 3 Then
                '輸入長度太短
                tmpGoForward = False
            ElseIf TextBox_Password.Text.Trim.Length < 8 Then
                tmpGoForward = False
            Else
                '檢查email格式正確
                If TextBox_Username.Text.Trim.IndexOf("@") > 1 Then
                    Dim tmpIndex As Integer = TextBox_Username.Text.Trim.IndexOf(".", TextBox_Username.Text.Trim.IndexOf("@"))
                    If tmpIndex > 0 And tmpIndex < TextBox_Username.Text.Trim.Length - 1 Then
                        tmpGoForward = True
                    Else
                        tmpGoForward = False
                    End If
                Else
                    tmpGoForward = False
                End If
            End If
        End If

        ' An OTP shorter than 8 characters after trimming is shown in red. The colour is only a
        ' hint and does not affect Next.
        Try
            TextBox_OTP.Text = TextBox_OTP.Text.Trim
            If TextBox_OTP.Text.Length >= 8 Then
                Label_OTP.ForeColor = Color.Black
                TextBox_OTP.ForeColor = Color.Black
            Else
                Label_OTP.ForeColor = Color.Red
                TextBox_OTP.ForeColor = Color.Red
            End If
        Catch ex As Exception

        End Try
        If RadioButton_HadAccount.Checked Then
            PictureBox_Next.Enabled = tmpGoForward
        Else
            PictureBox_Next.Enabled = CheckBox_TermsOfUse.Checked
        End If

        If PictureBox_Next.Enabled Then
            PictureBox_Next.Image = My.Resources.arrow_r
        Else
            PictureBox_Next.Image = My.Resources.arrow_r_disable
        End If
    End Sub


    Private Sub CheckBox_TermsOfUse_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles CheckBox_TermsOfUse.CheckedChanged
        CheckLoginForm()
    End Sub

    ''' <summary>
    ''' Choosing to use the automatic account locks all account fields and forces Next on.
    ''' Unchecking it restores the fields and recomputes Next from their contents.
    ''' </summary>
    Private Sub CheckBox_JustUseIt_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles CheckBox_JustUseIt.CheckedChanged
        If CheckBox_JustUseIt.Checked = True Then
            RadioButton_HadAccount.Enabled = False
            RadioButton_GetNewAccount.Enabled = False
            TextBox_Username.Enabled = False
            TextBox_Password.Enabled = False
            TextBox_Email.Enabled = False
            TextBox_EmailConfirm.Enabled = False
            PictureBox_Next.Image = My.Resources.arrow_r
            PictureBox_Next.Enabled = True
        Else
            RadioButton_HadAccount.Enabled = True
            RadioButton_GetNewAccount.Enabled = True
            TextBox_Username.Enabled = True
            TextBox_Password.Enabled = True
            TextBox_Email.Enabled = True
            TextBox_EmailConfirm.Enabled = True
            CheckLoginForm()
        End If
    End Sub

    ''' <summary>
    ''' Editing the username clears the previous login failure, so a later ChangeLoginView treats
    ''' the login as not failed.
    ''' </summary>
    Private Sub TextBox_Username_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox_Username.KeyPress
        Me.LoginFailState = ""
        CheckLoginForm()
    End Sub
    Private Sub TextBox_Password_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox_Password.KeyPress
        CheckLoginForm()
    End Sub
    Private Sub TextBox_PssswordConfirm_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox_EmailConfirm.KeyPress
        CheckLoginForm()
    End Sub
    Private Sub TextBox_Email_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox_Email.KeyPress
        CheckLoginForm()
    End Sub

    Private Sub TextBox_Username_TextChanged(sender As System.Object, e As System.EventArgs) Handles TextBox_Username.TextChanged
        CheckLoginForm()
    End Sub

    Private Sub TextBox_Password_TextChanged(sender As System.Object, e As System.EventArgs) Handles TextBox_Password.TextChanged
        CheckLoginForm()
    End Sub

    Private Sub TextBox_PssswordConfirm_TextChanged(sender As System.Object, e As System.EventArgs) Handles TextBox_EmailConfirm.TextChanged
        CheckLoginForm()
    End Sub

    Private Sub TextBox_Email_TextChanged(sender As System.Object, e As System.EventArgs) Handles TextBox_Email.TextChanged
        CheckLoginForm()
    End Sub

    ''' <summary>
    ''' Switching mode lays out the panel first and then runs validation, so Next reflects the
    ''' fields of the new mode.
    ''' </summary>
    Private Sub RadioButton_HadAccount_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton_HadAccount.CheckedChanged
        ChangeLoginView()
        CheckLoginForm()
    End Sub
    Private Sub RadioButton_GetNewAccount_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton_GetNewAccount.CheckedChanged
        ChangeLoginView()
        CheckLoginForm()
    End Sub

    ''' <summary>
    ''' Rearranges the login panel for the selected mode. New-account mode shows the confirmation
    ''' box with masked input and unchecks the terms box, so Next stays off until the terms are
    ''' accepted. Existing-account mode hides those fields, clears them and checks the terms box.
    ''' After a failed login, this mode reuses the email and confirmation positions for the lock
    ''' link and the OTP field.
    ''' </summary>
    Private Sub ChangeLoginView()
        Try
            If RadioButton_GetNewAccount.Checked = True Then

                Label_Username.Text = PF.GetWording("Form_register_WebStorage_ID_email", True)
                Label_Username.Visible = True
                TextBox_Username.Visible = True
                Label_Password.Visible = True
                TextBox_Password.Visible = True


                Label_EmailConfirm.Text = PF.GetWording("Form_register_confirm_password", True)
                Label_EmailConfirm.Visible = True
                TextBox_EmailConfirm.PasswordChar = "*"c

                TextBox_EmailConfirm.Visible = True
                Label_Email.Visible = False
                TextBox_Email.Visible = False
                CheckBox_TermsOfUse.Enabled = True
                CheckBox_TermsOfUse.Checked = False

                Label_OTP.Visible = False
                TextBox_OTP.Visible = False
                LinkLabel_LoginLock.Visible = False
                LinkLabel_LoginLock.Visible = False
                '-----------------
                CheckBox_TermsOfUse.Visible = True
                TextBox_ArgeeService.Visible = True
                '---------------->>
            End If

            If RadioButton_HadAccount.Checked = True Then
                Label_Username.Text = PF.GetWording("TabPage_AccountInfo_accountname", True)

                Label_Username.Visible = True
                TextBox_Username.Visible = True
                Label_Password.Visible = True
                TextBox_Password.Visible = True

                Label_EmailConfirm.Visible = False
                TextBox_EmailConfirm.Visible = False
                TextBox_EmailConfirm.Text = ""
                Label_Email.Visible = False
                TextBox_Email.Visible = False
                TextBox_Email.Text = ""
                CheckBox_TermsOfUse.Enabled = False
                CheckBox_TermsOfUse.Checked = True


                CheckBox_TermsOfUse.Visible = False
                TextBox_ArgeeService.Visible = False
                '-----------------
                If LoginFailState = "" Then
                    '沒有登入失敗的話，不改變任何事情
                Else
                    ' The lock link takes the email label's place at a fixed size of 195 by 80,
                    ' and the OTP controls take the confirmation row; both rows are otherwise
                    ' hidden in this mode.
                    LinkLabel_LoginLock.Top = Label_Email.Top
                    LinkLabel_LoginLock.Left = Label_Email.Left
                    LinkLabel_LoginLock.Width = 195
                    LinkLabel_LoginLock.Height = 80

                    Label_OTP.Left = Label_EmailConfirm.Left
                    Label_OTP.Top = Label_EmailConfirm.Top
                    TextBox_OTP.Left = TextBox_EmailConfirm.Left
                    TextBox_OTP.Top = TextBox_EmailConfirm.Top


                    ' "504" shows an empty OTP field, "505" and "508" show a link, and any other
                    ' failure hides the OTP controls.
                    If LoginFailState = "504" Then
                        TextBox_OTP.Text = ""
                        Label_OTP.Visible = True
                        TextBox_OTP.Visible = True
                        LinkLabel_LoginLock.Visible = False
                    Else
                        If LoginFailState = "505" Then
                            LinkLabel_LoginLock.Links.Clear()
                            LinkLabel_LoginLock.Text = PF.GetWording("otp.lockedup", True) & vbCrLf & PF.GetWording("otp.unlock", True)

                            ' The whole label text becomes one link whose data is a URL from the
                            ' wording table; LinkLabel_LoginLock_LinkClicked opens it.
                            LinkLabel_LoginLock.Links.Add(0, LinkLabel_LoginLock.Text.Length, PF.GetWording("URL_OTP_Unlock", True))

                            Label_OTP.Visible = False
                            TextBox_OTP.Visible = False
                            LinkLabel_LoginLock.Visible = True
                        ElseIf LoginFailState = "508" Then
                            LinkLabel_LoginLock.Visible = True
                            LinkLabel_LoginLock.Links.Clear()
                            LinkLabel_LoginLock.Text = PF.GetWording("otp.captcha", True)

                            LinkLabel_LoginLock.Links.Add(0, LinkLabel_LoginLock.Text.Length, PF.GetWording("URL_Captcha_Unlock", True))

                            Label_OTP.Visible = False
                            TextBox_OTP.Visible = False
                            LinkLabel_LoginLock.Visible = True
                        Else
                            Label_OTP.Visible = False
                            TextBox_OTP.Visible = False
                        End If
                    End If
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Starts the clicked link's URL through Process.Start. A URL ending in "?v=" gets
    ''' UrlEncodeWebAuthenString appended first, and any failure to start it is ignored.
    ''' </summary>
    Private Sub LinkLabel_LoginLock_LinkClicked(sender As System.Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel_LoginLock.LinkClicked
        Try

            Dim NowURL As String = CStr(e.Link.LinkData)
            If (NowURL.EndsWith("?v=")) Then
                NowURL = CStr(NowURL & PF.UrlEncodeWebAuthenString)
            End If

            Process.Start(NowURL)
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Drags the form: while the left button is held, the window is placed at the cursor plus the
    ''' offset saved on MouseDown. If the form sat at (100, 100) with the cursor at (150, 120), the
    ''' offset is (-50, -20), and a cursor at (200, 200) moves the form to (150, 180).
    ''' </summary>
    Private Sub Form2_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        Try
            Dim pt As Point
            If e.Button = Windows.Forms.MouseButtons.Left Then
                pt = MousePosition
                pt.Offset(m_o.X, m_o.Y)
                Me.Location = pt
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Same drag rule for the title picture, using the offset saved by Form2_MouseDown.
    ''' </summary>
    Private Sub PictureBox_Title_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_Title.MouseMove
        Try
            Dim pt As Point
            If e.Button = Windows.Forms.MouseButtons.Left Then
                pt = MousePosition
                pt.Offset(m_o.X, m_o.Y)
                Me.Location = pt
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private m_o As System.Drawing.Point

    Private Sub Form2_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' The offset from the cursor to the window's corner, kept while the window is dragged.
        m_o = New Point(Me.Location.X - MousePosition.X, Me.Location.Y - MousePosition.Y)
    End Sub

    ''' <summary>
    ''' Reuses the form's handler, so dragging by the title picture moves the window the same way.
    ''' </summary>
    Private Sub PictureBox_Title_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Form2_MouseDown(sender, e)
    End Sub

    ''' <summary>
    ''' Shows the pressed close image, preferring a file in the application's image folder over the
    ''' built-in resource. It then closes with Cancel, which callers can tell apart from the OK that
    ''' LeaveWizard sets.
    ''' </summary>
    Private Sub PictureBox_Close_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox_Close.Click

        Dim tmpPath As String = AP_Dir & "\image\eeestorage_close_down.png"
        Dim tmpPic As PictureBox = Nothing

        If IO.File.Exists(tmpPath) Then
            Dim img As Image = Image.FromFile(tmpPath)
            PictureBox_Close.Image = img
        Else
            PictureBox_Close.Image = My.Resources.close_down
        End If

        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Restores the normal close image, with the same choice between the image file and the
    ''' built-in fallback.
    ''' </summary>
    Private Sub PictureBox_Close_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim tmpPath As String = AP_Dir & "\image\eeestorage_close.png"
        Dim tmpPic As PictureBox = Nothing

        If IO.File.Exists(tmpPath) Then
            Dim img As Image = Image.FromFile(tmpPath)
            PictureBox_Close.Image = img
        Else
            PictureBox_Close.Image = My.Resources.close
        End If
    End Sub
    ''' <summary>
    ''' Hover, leave and press images change only while the arrow is enabled, so a disabled arrow
    ''' keeps its greyed image.
    ''' </summary>
    Private Sub PictureBox_Last_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_Last.MouseMove
        If PictureBox_Last.Enabled Then
            PictureBox_Last.Image = My.Resources.arrow_l_over
        End If
    End Sub
    Private Sub PictureBox_Last_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox_Last.MouseLeave
        If PictureBox_Last.Enabled Then
            PictureBox_Last.Image = My.Resources.arrow_l
        End If
    End Sub
    Private Sub PictureBox_Last_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_Last.MouseDown
        If PictureBox_Last.Enabled Then
            PictureBox_Last.Image = My.Resources.arrow_l_down
        End If
    End Sub
    ''' <summary>
    ''' Same image rule for the Next arrow; CheckBackSetup and CheckLoginForm set the disabled image
    ''' when they turn it off.
    ''' </summary>
    Private Sub PictureBox_Next_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_Next.MouseMove
        If PictureBox_Next.Enabled Then
            PictureBox_Next.Image = My.Resources.arrow_r_over
        End If
    End Sub
    Private Sub PictureBox_Next_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox_Next.MouseLeave
        If PictureBox_Next.Enabled Then
            PictureBox_Next.Image = My.Resources.arrow_r
        End If
    End Sub
    Private Sub PictureBox_Next_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_Next.MouseDown
        If PictureBox_Next.Enabled Then
            PictureBox_Next.Image = My.Resources.arrow_r_down
        End If
    End Sub
    Private Sub TextBox_OTP_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox_OTP.KeyPress
        CheckLoginForm()
    End Sub

    Private Sub TextBox_OTP_TextChanged(sender As System.Object, e As System.EventArgs) Handles TextBox_OTP.TextChanged
        CheckLoginForm()
    End Sub

    ''' <summary>
    ''' Starts the automatic-account check on a background thread when none is running. If one is
    ''' still alive, it blocks the calling thread for one second instead, which gives GetNewAccount
    ''' its waiting time. The thread is marked as background, so it does not keep the process
    ''' running after the forms close.
    ''' </summary>
    Private Sub RunAutoAccountCheckThread()
        If CheckThread Is Nothing Then
            CheckThread = New Threading.Thread(AddressOf CheckMBState)
            CheckThread.IsBackground = True
            CheckThread.Start()
        Else
            If CheckThread.IsAlive Then
                System.Threading.Thread.Sleep(1000)
            Else
                CheckThread = New Threading.Thread(AddressOf CheckMBState)
                CheckThread.IsBackground = True
                CheckThread.Start()
            End If
        End If

    End Sub

    Private CheckThread As System.Threading.Thread
    '自動帳號用，只檢察一次，檢察過一次後就不再檢察
    Private Sub CheckMBState()
        ' Maps the server's answer to IsAutoAccount. State 1 also stores the automatic ID and
        ' password, states 2 to 4 give 0, and states 0 and 5 give -1, which makes GetNewAccount
        ' start another check. Any other state, or an exception, leaves the fields unchanged.
        Try
            Dim checkResult As obsaZaDLL.ServerAPI.SelfActivation_Return = SAPI.API_SelfActivation
            Select Case checkResult.ReturnState
                Case 0
                    '未知狀態，但是可知的是，這一台沒有auto account
                    IsAutoAccount = -1
                Case 1
                    '自動帳號
                    IsAutoAccount = 1
                    ComeInAutoAccount = True
                    AutoAccount_UID = checkResult.Userid
                    AutoAccount_PWD = checkResult.UserPwd
                Case 2
                    '正規使用者
                    IsAutoAccount = 0
                    ComeInAutoAccount = False
                Case 3
                    IsAutoAccount = 0
                    ComeInAutoAccount = False
                Case 4
                    '被停權
                    IsAutoAccount = 0
                    ComeInAutoAccount = False
                Case 5
                    IsAutoAccount = -1
            End Select
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reads rules from the older client.db in the temp folder as id-to-path pairs sorted by id.
    ''' Any failure to open or query it, such as a deleted file, is swallowed and the rows read so
    ''' far are returned, usually none. A repeated id also stops reading at that row, because
    ''' SortedList.Add throws. The connection is closed in Finally on every path.
    ''' </summary>
    Public Function Backup_GetRuleListFromRuletable() As SortedList
        Dim tmpList As New SortedList
        Dim conn As SQLiteConnection = Nothing

        Try
            conn = New SQLiteConnection("Data Source=" & PF.TempFolder & "client.db;Version=3;New=False")
            conn.Open()

            Dim cmd As SQLiteCommand = Nothing

            cmd = New SQLiteCommand("Select id,FullPath From RuleTable", conn)
            Dim rdr As SQLiteDataReader = cmd.ExecuteReader()

            If rdr.HasRows Then
                While rdr.Read()
                    tmpList.Add(rdr.GetValue(0), rdr.GetString(1))
                End While
            End If

            rdr.Close()
            rdr = Nothing
            cmd = Nothing
            conn.Close()
            conn = Nothing
        Catch ex As Exception
        Finally
            Try
                If Not conn Is Nothing Then
                    conn.Close()
                    conn.Dispose()
                    conn = Nothing
                End If
            Catch ex As Exception
            End Try
        End Try

        Return tmpList

    End Function

    ''' <summary>
    ''' Polls for stored credentials while the login page is open. The timer is stopped first so
    ''' that a slow check cannot overlap the next tick. It is restarted while the ID or password is
    ''' missing or the stored ID belongs to an automatic account; only real credentials end the
    ''' wizard.
    ''' </summary>
    Private Sub LoginCheckTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles LoginCheckTimer.Tick


        LoginCheckTimer.Stop()

        If PF.USERID_Is_Null Or PF.userPassword_Is_Null Then
            LoginCheckTimer.Start()
            Exit Sub
        End If

        If PF.UserIdIsAutoAccount Then
            LoginCheckTimer.Start()
            Exit Sub
        End If

        '判斷已經有登入了
        LeaveWizard()

    End Sub


    Private Sub Label_Step2_Des1_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles Label_Step2_Des1.CheckedChanged
        CheckAddRuleState()
    End Sub

    Private Sub RadioButton_Skip_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles RadioButton_Skip.CheckedChanged
        CheckAddRuleState()
    End Sub

    ''' <summary>
    ''' The first page-2 option acts as a master switch. While it is checked, the folder choices,
    ''' the path box and the picker button are enabled; otherwise they are greyed out. Next is
    ''' recomputed afterwards.
    ''' </summary>
    Private Sub CheckAddRuleState()
        If Label_Step2_Des1.Checked Then
            CheckBox_Desktop.Enabled = True
            CheckBox_MyDoc.Enabled = True
            CheckBox_OldDBSetting.Enabled = True
            CheckBox_UserSelect.Enabled = True

            TextBox_UserSelect.Enabled = True
            Button_UserSelect.Enabled = True
        Else
            CheckBox_Desktop.Enabled = False
            CheckBox_MyDoc.Enabled = False
            CheckBox_OldDBSetting.Enabled = False
            CheckBox_UserSelect.Enabled = False

            TextBox_UserSelect.Enabled = False
            Button_UserSelect.Enabled = False
        End If

        CheckBackSetup()
    End Sub

    ''' <summary>
    ''' The login poll ends with the wizard, so no later tick can leave a closed wizard.
    ''' </summary>
    Private Sub GalviZoWizard_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        If LoginCheckTimer IsNot Nothing Then
            LoginCheckTimer.Stop()
            LoginCheckTimer.Dispose()
            LoginCheckTimer = Nothing
        End If
    End Sub
End Class

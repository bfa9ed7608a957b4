' Drives a first-run setup wizard through two screens: an intro screen and a screen where the user
' either signs in or registers an account. nowStep selects the screen; Next runs NextClickHandle
' and then LoadStep, and Back steps down again. LeaveWizard closes the wizard with OK. While this
' runs, a background thread asks the server whether the machine can be self-activated. The thread
' writes IsAutoAccount and the AutoAccount_ fields, and timer1 and the account screen read them to
' offer the "just use it" path. LoginCheckTimer polls PF so the wizard can finish once a stored
' login shows up.
Imports System.IO
Imports Microsoft.VisualBasic

Public Class DriveWizard
    ''' <summary>
    ''' Set by the code that opens the wizard before Load runs. Every handler here dereferences PF
    ''' and SAPI directly.
    ''' </summary>
    Public PF As obsaZaDLL.PublicFunction
    Public SAPI As obsaZaDLL.ServerAPI
    ''' <summary>
    ''' Screen index. 0 or below shows the intro, 1 shows the account screen, and any higher value
    ''' makes LoadStep call LeaveWizard.
    ''' </summary>
    Public nowStep As Integer = 0
    ''' <summary>
    ''' Created lazily by Load_StepLogin. Because the field is WithEvents, assigning it hooks
    ''' LoginCheckTimer_Tick automatically.
    ''' </summary>
    Private WithEvents LoginCheckTimer As System.Windows.Forms.Timer
    ''' <summary>
    ''' True when the wizard opened straight onto the account screen for a self-activated machine.
    ''' While it is set, the Back click is ignored.
    ''' </summary>
    Private ComeInAutoAccount As Boolean = False
    ''' <summary>
    ''' Holds the last code returned by Login. ChangeLoginView and CheckLoginForm read it: "504"
    ''' keeps the OTP box, "505" and "508" show the unlock link, and other non-empty codes hide
    ''' both.
    ''' </summary>
    Private LoginFailState As String = ""
    ''' <summary>
    ''' Runs CheckMBState. RunAutoAccountCheckThread reuses this thread while it is alive and
    ''' replaces it once it has finished.
    ''' </summary>
    Private CheckThread As Threading.Thread
    ''' <summary>
    ''' One-second timer started with the background check. It shows the "just use it" controls
    ''' after the check reports a self-activated account.
    ''' </summary>
    Private WithEvents timer1 As New System.Windows.Forms.Timer
    Public IsAutoAccount As Integer = -1 '-1 =>還沒做過   0 =>不是AAM上架   1 = > AAM上架
    ''' <summary>
    ''' Filled by CheckMBState when self-activation returns state 1. CheckAutoAccount stores and
    ''' uses these when the user picks "just use it".
    ''' </summary>
    Public AutoAccount_UID As String = ""
    Public AutoAccount_PWD As String = ""
    ''' <summary>
    ''' The offset from the cursor to the form's top-left corner, captured on mouse down and
    ''' reapplied on each mouse move.
    ''' </summary>
    Dim m_o As Point

    ''' <summary>
    ''' Dragging can start from the form or from the title picture. Both call the same handler, so
    ''' they share m_o.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        AddHandler Me.MouseDown, AddressOf Form2_MouseDown
        AddHandler PictureBox_Title.MouseDown, AddressOf PictureBox_Title_MouseDown
    End Sub

    ''' <summary>
    ''' Each step is wrapped so that a failure while setting up one part does not stop the rest of
    ''' the form from loading.
    ''' </summary>
    Private Sub GalviZoWizard_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Try
            Me.Text = AP_Name
        Catch ex As Exception
        End Try
        ' A caller that has already found a self-activated account sets IsAutoAccount to 1 before
        ' showing the form. The wizard then skips the intro and locks Back. Otherwise it starts at
        ' the intro and begins the server check in the background.
        If IsAutoAccount = 1 Then
            ComeInAutoAccount = True
            
            nowStep = 1
            Try
                LoadStep()
            Catch ex As Exception
            End Try
            Try
                Me.PictureBox_Last.Image = My.Resources.arrow_l_disable
                Me.PictureBox_Last.Enabled = False
            Catch ex As Exception
            End Try
        Else
            Try
                LoadStep()
            Catch ex As Exception
            End Try
            Try
                RunAutoAccountCheckThread()
            Catch ex As Exception
            End Try
        End If

        ' Setting TopMost on and then off raises the form above other windows without keeping it
        ' pinned there.
        Try
            Me.TopMost = True
            Me.TopMost = False
        Catch ex As Exception
        End Try
        PF.ChangeFormLabelFontToSystemFort(Me)
    End Sub

    ''' <summary>
    ''' A step advances only when NextClickHandle accepts the current screen. LoadStep then renders
    ''' the new step, or leaves the wizard past step 1.
    ''' </summary>
    Private Sub PictureBox_Next_Click(sender As System.Object, e As System.EventArgs) Handles PictureBox_Next.Click
        Try
            If NextClickHandle() = True Then
                nowStep = nowStep + 1
                ' Entering the account screen needs the network when nothing is stored in
                ' PF.USERID. In that case the step is rolled back and the intro stays shown.
                If nowStep = 1 AndAlso PF.USERID.Length = 0 AndAlso PF.IsConnectionToWWW = False Then
                    MsgBox(PF.GetWording("Msg_neterror_checkconn", True), , PF.GetWording("BrivetixStorageNewName", True))
                    nowStep = nowStep - 1
                    Exit Sub
                End If
                LoadStep()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' LoadStep with nowStep 0 redraws the intro. If a login is already stored, returning to step 1
    ''' leaves the wizard at once.
    ''' </summary>
    Private Sub PictureBox_Last_Click(sender As System.Object, e As System.EventArgs) Handles PictureBox_Last.Click
        If ComeInAutoAccount Then Exit Sub
        nowStep = nowStep - 1
        LoadStep()
    End Sub

    ''' <summary>
    ''' Returns True to let the wizard advance. Only step 1 is validated, and every other step
    ''' passes through. Validation messages go to the user here, so the caller only reacts to the
    ''' result.
    ''' </summary>
    Private Function NextClickHandle() As Boolean
        Dim reValue As Boolean = False

        If nowStep = 1 Then
            ' Choosing "just use it" on a self-activated machine needs no typed credentials,
            ' because CheckAutoAccount handles them inside LeaveWizard.
            If IsAutoAccount = 1 And CheckBox_JustUseIt.Checked Then
                reValue = True
            ElseIf RadioButton_GetNewAccount.Checked Then
                Dim MsgStr As String
                MsgStr = ""
                If Me.TextBox_Username.Text.Length < 3 Then
                    MsgStr = IIf(MsgStr = "", "", MsgStr & vbCrLf) & PF.GetWording("FormSetAccountInfo_emailMsg", True)
                Else
                    If TextBox_Username.Text.Trim.IndexOf("@") > 1 Then
                        If Trim(TextBox_Username.Text.Trim.Split("@").GetValue(1)).IndexOf(".") > 0 Then
                        Else
                            MsgStr = IIf(MsgStr = "", "", MsgStr & vbCrLf) & PF.GetWording("FormSetAccountInfo_emailMsg", True)
                        End If
                    Else
                        MsgStr = IIf(MsgStr = "", "", MsgStr & vbCrLf) & PF.GetWording("FormSetAccountInfo_emailMsg", True)
                    End If
                End If
                ' Passwords need at least 8 characters, and TextBox_EmailConfirm must repeat the
                ' password exactly after trimming.
                If TextBox_Password.Text.Length < 8 Then
                    MsgStr = IIf(MsgStr = "", "", MsgStr & vbCrLf) & PF.GetWording("FormSetAccountInfo_Label_Help7", True)
                End If
                If TextBox_Password.Text.Trim <> TextBox_EmailConfirm.Text.Trim Then
                    MsgStr = IIf(MsgStr = "", "", MsgStr & vbCrLf) & PF.GetWording("FormSetAccountInfo_pwdMsg", True)
                End If
                If MsgStr <> "" Then
                    MsgBox(MsgStr, , PF.GetWording("BrivetixStorageNewName", True))
                    reValue = False
                Else
                    reValue = GetNewAccount()
                End If
            ElseIf RadioButton_HadAccount.Checked Then
                ' Exit Function here returns reValue, which is still False.
                If TextBox_Username.Text.Trim = "" Or TextBox_Password.Text.Trim = "" Then
                    MsgBox(PF.GetWording("FormLogin_Label_Loginfail", True), , AP_Name)
                    Exit Function
                End If

                ' The OTP box is visible only after a "504" reply, so the code typed there is sent
                ' only when the server asked for one.
                If Me.TextBox_OTP.Visible Then
                    LoginFailState = Login(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim, Me.TextBox_OTP.Text)
                Else
                    LoginFailState = Login(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim)
                End If

                If LoginFailState = "0" Then
                    reValue = True
                ElseIf LoginFailState = "252" Then ' Need Mail Check
                    If (PF.ShowReSendEmailDialog(TextBox_Username.Text.Trim, SAPI)) Then
                        If Me.TextBox_OTP.Visible Then
                            LoginFailState = Login(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim, Me.TextBox_OTP.Text)
                        Else
                            LoginFailState = Login(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim)
                        End If

                        Do While (LoginFailState = "252")
                            If PF.ShowReSendEmailDialog(TextBox_Username.Text.Trim, SAPI) = True Then
                                If Me.TextBox_OTP.Visible Then
                                    LoginFailState = Login(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim, Me.TextBox_OTP.Text)
                                Else
                                    LoginFailState = Login(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim)
                                End If
                            Else
                                Exit Do
                            End If
                        Loop
                    End If


                    If LoginFailState = "0" Then
                        reValue = True
                    Else
                        reValue = False
                    End If
                Else
                    ' Any other failure redraws the sign-in layout so the OTP box or the lock or
                    ' captcha link matches the new LoginFailState.
                    ChangeLoginView()
                    reValue = False
                End If
            End If
        Else
            ' Step 0, the intro, always lets the user continue.
            reValue = True
        End If

        Return reValue
    End Function

    ''' <summary>
    ''' Waits for the background self-activation check to produce a verdict, then registers the
    ''' account and signs in with it. Returns True only when the final login code is "0".
    ''' </summary>
    Private Function GetNewAccount() As Boolean
        Dim MAX_TimesOfWating As Integer = 5
        ' Up to six passes. While the thread is still running, each call blocks for one second. If
        ' the thread finished with -1, it is started again. If the check never settles, the method
        ' gives up after about six seconds and returns False.
        For TT = 0 To MAX_TimesOfWating
            If IsAutoAccount = -1 Then
                RunAutoAccountCheckThread()
            ElseIf IsAutoAccount >= 0 Then
                Exit For
            End If
        Next
        If IsAutoAccount = -1 Then
            Return False
        End If
        If SAPI.NewRegister(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim, Me.Text) Then
            Dim CRijndaelDll As New obsaZaDLL.CRijndael
            Dim PCID = PF.GetPC_ID()
            ' Credentials are stored encrypted twice, with the outer layer keyed by the machine's
            ' PC id. The "Encrypt:" prefix tells LoadStep to peel both layers in reverse order.
            PF.USERID = "Encrypt:" & CRijndaelDll.StringEncrypt(CRijndaelDll.StringEncrypt(TextBox_Username.Text.Trim, ""), PCID)

            PF.userPassword = "Encrypt:" & CRijndaelDll.StringEncrypt(CRijndaelDll.StringEncrypt(TextBox_Password.Text.Trim, ""), PCID)
            CRijndaelDll = Nothing

            ' Uses the same "252" resend-and-retry loop as NextClickHandle, without an OTP because
            ' a new account has none yet.
            LoginFailState = Login(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim)
            If LoginFailState = "0" Then
            ElseIf LoginFailState = "252" Then ' Need Mail Check
                If PF.ShowReSendEmailDialog(TextBox_Username.Text.Trim, SAPI) Then
                    LoginFailState = Login(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim)
                    Do While LoginFailState = "252"
                        If PF.ShowReSendEmailDialog(TextBox_Username.Text.Trim, SAPI) = True Then
                            LoginFailState = Login(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim)
                        Else
                            Exit Do
                        End If
                    Loop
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
    ''' Recursively copies every value and subkey of HKCU\RegA into HKCU\RegB. CreateSubKey opens
    ''' each key or creates it if missing, so neither path needs to exist beforehand.
    ''' </summary>
    Private Sub CopyRegKeyAToB(ByVal RegA As String, ByVal RegB As String)
        Dim SKA As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(RegA, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Dim SKB As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(RegB, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Dim KeyNameA() As String
        Dim I As Integer
        ' Values are copied first, then the subkey names are read and each child pair is copied by
        ' recursion.
        KeyNameA = SKA.GetValueNames()
        For I = 0 To KeyNameA.Length - 1
            SKB.SetValue(KeyNameA(I), SKA.GetValue(KeyNameA(I)))
        Next
        SKB = Nothing
        KeyNameA = SKA.GetSubKeyNames()
        SKA = Nothing
        For I = 0 To KeyNameA.Length - 1
            ' Joins each child name with a single backslash whether or not the parent path already
            ' ends in one.
            CopyRegKeyAToB(IIf(RegA.EndsWith("\"), RegA & KeyNameA(I), RegA & "\" & KeyNameA(I)), IIf(RegB.EndsWith("\"), RegB & KeyNameA(I), RegB & "\" & KeyNameA(I)))
        Next
    End Sub
    ''' <summary>
    ''' Draws the screen for nowStep. Any pending login poll is stopped first, and Load_StepLogin
    ''' restarts it only if the account screen is shown again.
    ''' </summary>
    Private Sub LoadStep()
        Try
            If Me.LoginCheckTimer IsNot Nothing Then
                Me.LoginCheckTimer.Stop()
            End If

        Catch ex As Exception
        End Try
        If nowStep <= 0 Then
            Call Load_Step1()
        ElseIf nowStep = 1 Then
            ' Stored credentials may be plain or carry the "Encrypt:" prefix. Both are turned into
            ' plain text before being judged.
            Dim CRijndaelDll As New obsaZaDLL.CRijndael
            Dim USERID As String = PF.USERID
            Dim userPassword As String = PF.userPassword
            Dim PCID = PF.GetPC_ID()
            If USERID.Split(":").GetValue(0) = "Encrypt" Then
                USERID = CRijndaelDll.StringDecrypt(CRijndaelDll.StringDecrypt(USERID.Split(":").GetValue(1), PCID), "")
            End If
            If userPassword.Split(":").GetValue(0) = "Encrypt" Then
                userPassword = CRijndaelDll.StringDecrypt(CRijndaelDll.StringDecrypt(userPassword.Split(":").GetValue(1), PCID), "")

            End If

            ' A complete stored login skips the account screen. A user id starting with "@@" is
            ' treated as not a real login.
            If USERID.Length > 0 And userPassword.Length > 0 And USERID.StartsWith("@@") = False Then

                Call LeaveWizard()
            ElseIf USERID.StartsWith("@@") Or ((USERID.Length = 0 Or userPassword.Length = 0) And Me.IsAutoAccount = 1) Then
                Call Load_StepLogin()
                Me.CheckBox_JustUseIt.Visible = True
                Me.RadioButton_GetNewAccount.Checked = True
                Me.CheckBox_TermsOfUse.Visible = True
                Me.TextBox_ArgeeService.Visible = True
                Call CheckLoginForm()
            ElseIf USERID.Length = 0 Or userPassword.Length = 0 Then
                Call Load_StepLogin()
                Call CheckLoginForm()
            Else
                Call LeaveWizard()
            End If
        Else
            Call LeaveWizard()
        End If
    End Sub
    ''' <summary>
    ''' Finishes the wizard with DialogResult OK, which closes the dialog. If the "just use it"
    ''' account cannot connect, a message is shown and the wizard stays open.
    ''' </summary>
    Private Sub LeaveWizard()
        If CheckAutoAccount() = False Then
            MsgBox(PF.GetWording("Msg_NotConnection", True), , AP_Name)
            Exit Sub
        End If
        ' Marks the wizard as run and fills in the sync folder id by querying the server for
        ' "MySyncFolder" when none is stored yet.
        PF.Backup_DBNeedReload = True
        PF.SetFunctionWizardHadRun(RegKey_Name, AP_Name, "")

        PF.IsAgreeService = True
        If PF.Drive_MySyncFolder_ID = "" Then
            PF.Drive_MySyncFolder_ID = SAPI.API_Propfind(PF.FolderID_SyncFolder, "MySyncFolder", obsaZaDLL.ServerAPI.FItemType.TypeEmpty).FID
        End If
        ' On OS major version 8 and later, a shortcut from the work folder is copied into the
        ' user's Links folder. That path is built by lower-casing the Documents path and replacing
        ' "documents" with "Links". A failed copy is ignored.
        If System.Environment.OSVersion.Version.Major >= 8 Then
            ''Windows 8 之後 , 自動使用我們附的捷徑
            Try
                System.IO.File.Copy(PF.WorkFolder & "BRIVERIA WebStorage Drive.lnk", System.Environment.GetFolderPath(Environment.SpecialFolder.Personal).ToLower.Replace("documents", "Links") & "\BRIVERIA WebStorage Drive.lnk")
            Catch ex As Exception
            End Try
        End If


        PF.SetFunctionWizardHadRun(RegKey_Name, AP_Name, "")
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    ''' <summary>
    ''' Returns False only when the "just use it" path was taken and the self-activated credentials
    ''' still could not connect after the retries. For any other path, it returns True without
    ''' contacting the server.
    ''' </summary>
    Private Function CheckAutoAccount() As Boolean
        Dim ConnectIsOK As Boolean = True
        If IsAutoAccount = 1 And CheckBox_JustUseIt.Checked = True Then
            Dim CRijndaelDll As New obsaZaDLL.CRijndael
            Dim PCID = PF.GetPC_ID()
            ' Stores the uid and pwd pair as two double-encrypted parts joined by ";", using the
            ' same layering as PF.USERID.
            PF.JustUseItUSERID = CRijndaelDll.StringEncrypt(CRijndaelDll.StringEncrypt(AutoAccount_UID, ""), PCID) & ";" & CRijndaelDll.StringEncrypt(CRijndaelDll.StringEncrypt(AutoAccount_PWD, ""), PCID)
            ' This local SAPI shadows the form's field, so the probe here does not change the
            ' session that Login uses.
            Dim SAPI As obsaZaDLL.ServerAPI = Nothing
            Try
                SAPI = obsaZaDLL.ServerAPI.GetServerAPI(PF, "")
            Catch ex As Exception
            End Try
            Try
                SAPI.NowUserID = AutoAccount_UID
                SAPI.NowUserPassword = AutoAccount_PWD
                Dim MA As Integer = 0
                ' Requests a token up to 10 times. MA counts attempts and the loop exits when it
                ' reaches 11.
                Do While SAPI.IsConnected = False
                    MA = MA + 1
                    If MA > 10 Then
                        Exit Do
                    End If
                    SAPI.API_RequestToken_New("", False)
                    Dim UIs() As String
                    ' userPInfo is read as "key:value" pairs split by ";". For example,
                    ' "capacity:10;freecapacity:4" stores "10" as the package size and "4" as the
                    ' free size. Keys are compared case-insensitively, and a malformed pair is
                    ' skipped.
                    If SAPI.IsConnected = True And SAPI.userPInfo <> "" Then
                        UIs = SAPI.userPInfo.Split(";")
                        For Each L As String In UIs
                            Try
                                If CStr(L.Split(":").GetValue(0) & "").ToLower = "capacity" Then
                                    PF.Reg_AutoAccount_PackageSize = CStr(L.Split(":").GetValue(1) & "").ToLower
                                End If
                                If CStr(L.Split(":").GetValue(0) & "").ToLower = "freecapacity" Then
                                    PF.Reg_AutoAccount_PackageFreeSize = CStr(L.Split(":").GetValue(1) & "").ToLower
                                End If
                                If CStr(L.Split(":").GetValue(0) & "").ToLower = "expire" Then
                                    PF.Reg_AutoAccount_PackageEDay = CStr(L.Split(":").GetValue(1) & "").ToLower
                                End If


                            Catch ex As Exception
                            End Try
                        Next
                    End If
                Loop
                If SAPI.IsConnected = False Then
                    ConnectIsOK = False
                End If
            Catch ex As Exception
            End Try
            CRijndaelDll = Nothing
        End If
        Return ConnectIsOK
    End Function

    ''' <summary>
    ''' Intro screen. Back is disabled because there is no earlier step, and the sign-in panel stays
    ''' hidden.
    ''' </summary>
    Private Sub Load_Step1()
        '顯示"X" 按鈕
        Me.PictureBox_Close.Visible = True

        '背景圖
        Me.BackgroundImage = My.Resources.guide_step1_bg
        'Title Label標題
        Me.Label_Title.Text = PF.GetWording(AP_Name & "_guide_step1_title", True)

        'Text
        Me.RichTextBox_Text.Text = PF.GetWording(AP_Name & "_guide_step1_text", True)
        Me.RichTextBox_Text.Location = New Point(45, 150)
        Me.RichTextBox_Text.Visible = True
        Me.RichTextBox_Text.Visible = True
        'Login Panel
        Panel_Login.Location = New Point(40, 150)
        Panel_Login.Visible = False

        ''上一頁按鈕
        Me.PictureBox_Last.Enabled = False
        Me.PictureBox_Last.Image = My.Resources.arrow_l_disable
        ''下一頁按鈕
        Me.PictureBox_Next.Enabled = True
        Me.PictureBox_Next.Image = My.Resources.arrow_r

        Exit Sub

    End Sub

    ''' <summary>
    ''' Account screen. Labels come from PF.GetWording, the terms controls show only in new-account
    ''' mode, and the login poll starts. ChangeLoginView then lays out the fields for the selected
    ''' mode.
    ''' </summary>
    Private Sub Load_StepLogin()
        '顯示"X" 按鈕
        Me.PictureBox_Close.Visible = True

        'Title Label標題
        Me.Label_Title.Text = PF.GetWording("Guide_stepLogin_title", True)
        Me.Label_Title.Visible = True

        'Text
        Me.RichTextBox_Text.Text = ""
        ' The text box is parked at the form's far corner as well as hidden, so it cannot overlap
        ' the sign-in panel.
        Me.RichTextBox_Text.Location = New Point(Me.Width - 1, Me.Height - 1)
        Me.RichTextBox_Text.Visible = False
        'Login Panel
        Panel_Login.Location = New Point(45, 150)
        Me.RadioButton_HadAccount.Text = PF.GetWording("Guide_stepLogin_Login", True)
        Me.RadioButton_GetNewAccount.Text = PF.GetWording("Guide_stepLogin_GetAccount", True)
        Me.Label_Username.Text = PF.GetWording("Form_register_WebStorage_ID", True)
        Me.Label_Username.Text = PF.GetWording("TabPage_AccountInfo_accountname", True)
        Me.Label_Password.Text = PF.GetWording("Guide_stepLogin_password", True)
        Me.Label_EmailConfirm.Text = PF.GetWording("Form_register_confirm_password", True)
        Me.Label_Email.Text = PF.GetWording("Guide_stepLogin_Email", True)
        Me.CheckBox_TermsOfUse.Text = PF.GetWording("I_accept_eula", True)
        Me.TextBox_ArgeeService.Text = PF.GetWording("Guide_stepLogin_ArgeeText", True)
        Me.CheckBox_JustUseIt.Text = PF.GetWording("Msg_NotUpdateLogin", True)
        Me.Label_OTP.Text = PF.GetWording("otp.entersecucode", True)

        Panel_Login.Visible = True

        ''上一頁按鈕
        Me.PictureBox_Last.Enabled = True
        Me.PictureBox_Last.Image = My.Resources.arrow_l

        ''下一頁按鈕
        Me.PictureBox_Next.Enabled = True
        Me.PictureBox_Next.Image = My.Resources.arrow_r

        Me.CheckBox_TermsOfUse.Visible = False
        Me.TextBox_ArgeeService.Visible = False

        If Me.RadioButton_GetNewAccount.Checked Then
            Me.CheckBox_TermsOfUse.Visible = True
            Me.TextBox_ArgeeService.Visible = True
        End If
        Try
            ' Created once and restarted on every visit. LoadStep stops it whenever a step is
            ' loaded.
            If Me.LoginCheckTimer Is Nothing Then
                Me.LoginCheckTimer = New System.Windows.Forms.Timer()
                Me.LoginCheckTimer.Interval = PF.LoginCheckTimerInterval
                Me.LoginCheckTimer.Enabled = True
            End If
            Me.LoginCheckTimer.Start()
        Catch ex As Exception
        End Try
        Call ChangeLoginView()
    End Sub

    ''' <summary>
    ''' Signs in through the form's SAPI and returns the server code as text: "0" success, "252"
    ''' mail not confirmed, "504" OTP needed, others failure. It returns an empty string when either
    ''' field is blank or an exception occurs. Most failures are reported to the user here.
    ''' </summary>
    Private Function Login(ByVal inUserId As String, ByVal inUserPwd As String, Optional ByVal OTP As String = "") As String
        Dim reStr As String = ""
        Try
            Dim ifLoginSAPI_OK As Boolean = False
            ' An existing session token is released first, so the new attempt never reuses the
            ' previous user's session.
            If SAPI.IsConnected Then
                SAPI.API_ReleaseToken()
            End If

            If inUserId.Trim = "" Or inUserPwd.Trim = "" Then Return reStr
            Try
                SAPI.NowUserID = inUserId
                SAPI.NowUserPassword = inUserPwd
            Catch ex As Exception
            End Try
            PF.debugLog(obsaZaDLL.PublicFunction.debugType.debugSystem, My.Application.Info.AssemblyName & _
                        " Login " & _
                        "UserID:" & SAPI.NowUserID)

            reStr = SAPI.API_RequestToken_New(OTP, True)

            ' Only success clears LoginFailState here. On failure the callers store the returned
            ' code themselves.
            If reStr.Trim = "0" Then
                LoginFailState = ""
                PF.LoginFlag = True
            Else
                ' With no network, failures are not reported to the user.
                If My.Computer.Network.IsAvailable = True Then
                    If (SAPI.RequestTokenServerError = True) Then
                        PF.debugLog(obsaZaDLL.PublicFunction.debugType.debugError, My.Application.Info.AssemblyName & _
                                    " Login " & _
                                    "Server Error.")
                        MsgBox(PF.GetWording("Msg_NotConnection", True), , AP_Name)
                    Else
                        ' For "504" a message appears only when an OTP was actually sent. The
                        ' first "504" just makes ChangeLoginView reveal the OTP box.
                        If reStr = "504" Then
                            PF.debugLog(obsaZaDLL.PublicFunction.debugType.debugError, My.Application.Info.AssemblyName & _
                                        " Login " & _
                                        "OTP Need.")
                            If OTP.Trim <> "" Then
                                MsgBox(PF.GetWording("otp.authfail", True), , AP_Name)
                            End If
                        Else
                            ' "252" is only logged, because the callers run the resend-mail dialog
                            ' for it.
                            If reStr = "252" Then
                                PF.debugLog(obsaZaDLL.PublicFunction.debugType.debugError, My.Application.Info.AssemblyName & _
                                            " Need Check Email.")
                            Else
                                PF.debugLog(obsaZaDLL.PublicFunction.debugType.debugError, My.Application.Info.AssemblyName & _
                                            " Login " & _
                                            "UID/PWD Error.")
                                MsgBox(PF.GetWording("FormLogin_Label_Loginfail", True), , AP_Name)
                            End If
                        End If
                    End If
                End If

            End If

        Catch ex As Exception
            PF.debugLog(obsaZaDLL.PublicFunction.debugType.debugError, My.Application.Info.AssemblyName & _
                        " Login " & _
                        "Err:" & ex.Message)

        End Try
        ' Any connected session counts as acceptance of the service terms.
        If SAPI.IsConnected Then
            PF.IsAgreeService = True
        End If
        Return reStr
    End Function

    ''' <summary>
    ''' Runs on every keystroke and toggle. It colours invalid fields red and decides whether Next
    ''' is enabled and which arrow image it shows.
    ''' </summary>
    Private Sub CheckLoginForm()
        ' In "just use it" mode, only acceptance of the terms gates Next, and the field checks
        ' below are skipped.
        If Me.CheckBox_JustUseIt.Checked = True Then
            Me.CheckBox_TermsOfUse.Enabled = True
            If Me.CheckBox_TermsOfUse.Checked Then
                Me.PictureBox_Next.Image = My.Resources.arrow_r
                Me.PictureBox_Next.Enabled = True
            Else
                Me.PictureBox_Next.Image = My.Resources.arrow_r_disable
                Me.PictureBox_Next.Enabled = False
            End If
            Exit Sub
        End If
        ' In sign-in mode, fields are never coloured red. The OTP box is hidden again once
        ' LoginFailState is no longer "504", for example after the username is edited.
        If RadioButton_HadAccount.Checked Then
            Me.Label_Username.ForeColor = Color.Black
            Me.Label_Password.ForeColor = Color.Black
            Me.Label_Email.ForeColor = Color.Black
            Me.Label_EmailConfirm.ForeColor = Color.Black
            Me.TextBox_Username.ForeColor = Color.Black
            Me.TextBox_Password.ForeColor = Color.Black
            ' While the code box is asked for, it keeps its place and the code typed in it.
            If LoginFailState <> "504" Then
                Me.Label_OTP.Visible = False
                Me.TextBox_OTP.Visible = False
                Call ChangeLoginView()
            End If
        Else
            If TextBox_Username.Text.Length < 3 Then
                Me.Label_Username.ForeColor = Color.Red
            Else
                Me.Label_Username.ForeColor = Color.Black
            End If
            If TextBox_Password.Text.Length < 8 Then
                Me.Label_Password.ForeColor = Color.Red
            Else
                Me.Label_Password.ForeColor = Color.Black
            End If
            ' This check looks for a "." after the "@" that is not the last character. "ab@c."
            ' fails because the "." at index 4 is the final character.
            If TextBox_Username.Text.Trim.IndexOf("@") > 1 Then
                Dim NowPoint As Integer = TextBox_Username.Text.Trim.IndexOf(".", TextBox_Username.Text.Trim.IndexOf("@"))
                If (NowPoint > 0) And (NowPoint < (TextBox_Username.Text.Trim.Length - 1)) Then
                    Me.TextBox_Username.ForeColor = Color.Black
                    Me.Label_Username.ForeColor = Color.Black
                Else
                    Me.TextBox_Username.ForeColor = Color.Red
                    Me.Label_Username.ForeColor = Color.Red
                End If
            Else
                Me.TextBox_Username.ForeColor = Color.Red
                Me.Label_Username.ForeColor = Color.Red
            End If
            If Me.TextBox_Password.Text.Trim = Me.TextBox_EmailConfirm.Text.Trim And Me.TextBox_EmailConfirm.Text.Trim.Length > 0 Then
                Me.Label_EmailConfirm.ForeColor = Color.Black
            Else
                Me.Label_EmailConfirm.ForeColor = Color.Red
            End If
        End If
        ' intFlag controls Next only in sign-in mode. It needs a non-blank username of at least 3
        ' characters and a non-blank password.
        Dim intFlag As Boolean = False
        If RadioButton_HadAccount.Checked Then
            If Me.TextBox_Username.Text.Trim = "" Or Me.TextBox_Password.Text.Trim = "" Then
                intFlag = False
            ElseIf TextBox_Username.Text.Trim.Length < 3 Then
                intFlag = False
            ElseIf TextBox_Password.Text.Trim.Length < 1 Then
                intFlag = False
            Else
                intFlag = True
            End If
        Else
            If Me.TextBox_Username.Text.Trim = "" Or Me.TextBox_Password.Text.Trim = "" Or Me.TextBox_EmailConfirm.Text.Trim = "" Then
                intFlag = False
            ElseIf Me.TextBox_Email.Text.Trim <> Me.TextBox_EmailConfirm.Text.Trim Then
                intFlag = False
            ElseIf TextBox_Username.Text.Trim.Length < 3 Then
                intFlag = False
            ElseIf TextBox_Password.Text.Trim.Length < 8 Then
                intFlag = False
            ElseIf TextBox_Username.Text.Trim.IndexOf("@") > 1 Then
                Dim NowPoint As Integer = TextBox_Username.Text.Trim.IndexOf(".", TextBox_Username.Text.Trim.IndexOf("@"))
                If (NowPoint > 0) And (NowPoint < (TextBox_Username.Text.Trim.Length - 1)) Then
                    intFlag = True
                Else
                    intFlag = False
                End If
            Else
                intFlag = False
            End If
        End If
        ' The OTP text is trimmed in place and shown red while shorter than 8 characters.
        Try
            Me.TextBox_OTP.Text = Me.TextBox_OTP.Text.Trim
            If Me.TextBox_OTP.Text.Length >= 8 Then
                Me.Label_OTP.ForeColor = Color.Black
                Me.TextBox_OTP.ForeColor = Color.Black
            Else
                Me.Label_OTP.ForeColor = Color.Red
                Me.TextBox_OTP.ForeColor = Color.Red
            End If
        Catch ex As Exception
        End Try
        ' In new-account mode, Next follows only the terms checkbox. The full field validation
        ' runs when Next is clicked, in NextClickHandle.
        If RadioButton_HadAccount.Checked Then
            Me.PictureBox_Next.Enabled = intFlag
        Else
            Me.PictureBox_Next.Enabled = CheckBox_TermsOfUse.Checked
        End If
        If Me.CheckBox_JustUseIt.Checked = True Then
            Me.PictureBox_Next.Enabled = True
        End If
        If Me.PictureBox_Next.Enabled Then
            Me.PictureBox_Next.Image = My.Resources.arrow_r
        Else
            Me.PictureBox_Next.Image = My.Resources.arrow_r_disable
        End If
    End Sub
    Private Sub CheckBox_TermsOfUse_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles CheckBox_TermsOfUse.CheckedChanged
        Call CheckLoginForm()
    End Sub
    ''' <summary>
    ''' Switching "just use it" on hides every credential input and moves the terms controls up into
    ''' the freed space. It then unchecks the terms so the user must accept them for this path.
    ''' </summary>
    Private Sub CheckBox_JustUseIt_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles CheckBox_JustUseIt.CheckedChanged
        If Me.CheckBox_JustUseIt.Checked = True Then
            Me.RadioButton_HadAccount.Enabled = False
            Me.RadioButton_GetNewAccount.Enabled = False
            Me.TextBox_Username.Enabled = False
            Me.TextBox_Password.Enabled = False
            Me.TextBox_Email.Enabled = False
            Me.TextBox_EmailConfirm.Enabled = False
            Me.TextBox_OTP.Enabled = False

            Me.RadioButton_HadAccount.Visible = False
            Me.RadioButton_GetNewAccount.Visible = False
            Me.TextBox_Username.Visible = False
            Me.TextBox_Password.Visible = False
            Me.TextBox_Email.Visible = False
            Me.TextBox_EmailConfirm.Visible = False
            Me.TextBox_OTP.Visible = False

            Me.Label_Email.Visible = False
            Me.Label_EmailConfirm.Visible = False
            Me.Label_OTP.Visible = False
            Me.Label_Password.Visible = False
            Me.Label_Username.Visible = False

            Call CheckLoginForm()
            Me.TextBox_ArgeeService.Visible = True
            Me.CheckBox_TermsOfUse.Visible = True
            Me.CheckBox_TermsOfUse.Top = 45
            Me.TextBox_ArgeeService.Top = 62
            Me.CheckBox_TermsOfUse.Checked = False
        Else
            Me.RadioButton_HadAccount.Enabled = True
            Me.RadioButton_GetNewAccount.Enabled = True
            Me.TextBox_Username.Enabled = True
            Me.TextBox_Password.Enabled = True
            Me.TextBox_EmailConfirm.Enabled = True
            Me.TextBox_OTP.Enabled = True

            Me.RadioButton_HadAccount.Visible = True
            Me.RadioButton_GetNewAccount.Visible = True
            Me.TextBox_Username.Visible = True
            Me.TextBox_Password.Visible = True
            Me.TextBox_EmailConfirm.Visible = True
            ' Switching "just use it" off restores the inputs, but the OTP box and TextBox_Email
            ' stay hidden until ChangeLoginView or a new login result shows them.
            Me.TextBox_OTP.Visible = False

            Me.Label_EmailConfirm.Visible = True
            Me.Label_OTP.Visible = False
            Me.Label_Password.Visible = True
            Me.Label_Username.Visible = True
            Me.CheckBox_TermsOfUse.Top = 160
            Me.TextBox_ArgeeService.Top = 177
            Call CheckLoginForm()
            ' The terms start unchecked for a new account and checked for sign-in, matching the
            ' radio button handler.
            If Me.RadioButton_GetNewAccount.Checked Then
                Me.CheckBox_TermsOfUse.Checked = False
            Else
                Me.CheckBox_TermsOfUse.Checked = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Typing a new username clears the last login code, so the next CheckLoginForm drops the OTP
    ''' box.
    ''' </summary>
    Private Sub TextBox_Username_KeyPress(sender As System.Object, e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox_Username.KeyPress
        Me.LoginFailState = ""
        CheckLoginForm()
    End Sub
    Private Sub TextBox_Password_KeyPress(sender As System.Object, e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox_Password.KeyPress
        CheckLoginForm()
    End Sub
    Private Sub TextBox_PssswordConfirm_KeyPress(sender As System.Object, e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox_EmailConfirm.KeyPress
        CheckLoginForm()
    End Sub
    Private Sub TextBox_Email_KeyPress(sender As System.Object, e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox_Email.KeyPress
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

    Private Sub RadioButton_HadAccount_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles RadioButton_HadAccount.CheckedChanged
        Call ChangeLoginView()
        CheckLoginForm()
    End Sub

    ''' <summary>
    ''' A new account must actively accept the terms, while sign-in gets them pre-accepted.
    ''' </summary>
    Private Sub RadioButton_GetNewAccount_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles RadioButton_GetNewAccount.CheckedChanged
        If Me.RadioButton_GetNewAccount.Checked Then
            Me.CheckBox_TermsOfUse.Checked = False
        Else
            Me.CheckBox_TermsOfUse.Checked = True
        End If
        Call ChangeLoginView()
        CheckLoginForm()
    End Sub
    ''' <summary>
    ''' Lays out the account panel for the selected radio button. In "just use it" mode it does
    ''' nothing, because that handler manages visibility itself.
    ''' </summary>
    Private Sub ChangeLoginView()
        If CheckBox_JustUseIt.Checked = True Then
            Exit Sub
        End If
        Try
            If Me.RadioButton_GetNewAccount.Checked Then

                Me.Label_Username.Text = PF.GetWording("Form_register_WebStorage_ID_email", True)
                Me.Label_Username.Visible = True
                Me.TextBox_Username.Visible = True
                Me.Label_Password.Visible = True
                Me.TextBox_Password.Visible = True
                Me.Label_EmailConfirm.Text = PF.GetWording("Form_register_confirm_password", True)
                Me.Label_EmailConfirm.Visible = True
                ' In new-account mode, TextBox_EmailConfirm serves as the masked password
                ' confirmation, and TextBox_Email stays hidden.
                Me.TextBox_EmailConfirm.PasswordChar = "*"c
                Me.TextBox_EmailConfirm.Visible = True
                Me.Label_Email.Visible = False
                Me.TextBox_Email.Visible = False

                Me.CheckBox_TermsOfUse.Enabled = True
                Me.Label_OTP.Visible = False
                Me.TextBox_OTP.Visible = False
                Me.LinkLabel_LoginLock.Visible = False
                Me.LinkLabel_LoginLock.Visible = False
                Me.CheckBox_TermsOfUse.Visible = True
                Me.TextBox_ArgeeService.Visible = True
            End If

            ' In sign-in mode, the confirmation and email boxes are hidden and cleared, and the
            ' terms checkbox is forced on and hidden.
            If Me.RadioButton_HadAccount.Checked Then
                Me.Label_Username.Text = PF.GetWording("TabPage_AccountInfo_accountname", True)
                Me.Label_Username.Visible = True
                Me.TextBox_Username.Visible = True
                Me.Label_Password.Visible = True
                Me.TextBox_Password.Visible = True
                Me.Label_EmailConfirm.Visible = False
                Me.TextBox_EmailConfirm.Visible = False
                Me.TextBox_EmailConfirm.Text = ""
                Me.Label_Email.Visible = False
                Me.TextBox_Email.Visible = False
                Me.TextBox_Email.Text = ""
                Me.CheckBox_TermsOfUse.Enabled = False
                Me.CheckBox_TermsOfUse.Checked = True
                Me.CheckBox_TermsOfUse.Visible = False
                Me.TextBox_ArgeeService.Visible = False

                ' After a failed login, the link label takes the email box's slot and the OTP
                ' controls take the confirmation box's slot, since both boxes are hidden in this
                ' mode.
                If LoginFailState <> "" Then
                    Me.LinkLabel_LoginLock.Top = Me.Label_Email.Top
                    Me.LinkLabel_LoginLock.Left = Me.Label_Email.Left
                    Me.LinkLabel_LoginLock.Width = 195
                    Me.LinkLabel_LoginLock.Height = 80
                    Me.Label_OTP.Left = Me.Label_EmailConfirm.Left
                    Me.Label_OTP.Top = Me.Label_EmailConfirm.Top
                    Me.TextBox_OTP.Left = Me.TextBox_EmailConfirm.Left
                    Me.TextBox_OTP.Top = Me.TextBox_EmailConfirm.Top
                    If LoginFailState = "504" Then
                        'Need OTP Validation
                        Me.TextBox_OTP.Text = ""
                        Me.Label_OTP.Visible = True
                        Me.TextBox_OTP.Visible = True

                        Me.LinkLabel_LoginLock.Visible = False

                    ElseIf LoginFailState = "505" Then
                        'Locked Up
                        Me.LinkLabel_LoginLock.Links.Clear()
                        ' The whole label text is one link, and its LinkData is the unlock URL
                        ' from the wording table, which LinkLabel_LoginLock_LinkClicked opens.
                        Me.LinkLabel_LoginLock.Text = PF.GetWording("otp.lockedup", True) & vbCrLf & PF.GetWording("otp.unlock", True)
                        Me.LinkLabel_LoginLock.Links.Add(0, Me.LinkLabel_LoginLock.Text.Length, PF.GetWording("URL_OTP_Unlock", True))
                        Me.Label_OTP.Visible = False
                        Me.TextBox_OTP.Visible = False
                        Me.LinkLabel_LoginLock.Visible = True

                    ElseIf LoginFailState = "508" Then
                        'Captcha
                        Me.LinkLabel_LoginLock.Links.Clear()
                        Me.LinkLabel_LoginLock.Visible = True
                        Me.LinkLabel_LoginLock.Text = PF.GetWording("otp.captcha", True)
                        Me.LinkLabel_LoginLock.Links.Add(0, Me.LinkLabel_LoginLock.Text.Length, PF.GetWording("URL_Captcha_Unlock", True))
                        Me.Label_OTP.Visible = False
                        Me.TextBox_OTP.Visible = False
                        Me.LinkLabel_LoginLock.Visible = True
                    Else
                        Me.Label_OTP.Visible = False
                        Me.TextBox_OTP.Visible = False
                    End If
                End If
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Starts timer1 and the self-activation thread. If the thread is still running, this call
    ''' blocks the calling thread for one second instead of starting another. GetNewAccount relies
    ''' on that pause as its wait.
    ''' </summary>
    Private Sub RunAutoAccountCheckThread()
        ''執行MB驗證

        timer1.Interval = 1000
        timer1.Enabled = True
        timer1.Start()
        If CheckThread Is Nothing Then
            CheckThread = New System.Threading.Thread(AddressOf CheckMBState)
            CheckThread.IsBackground = True
            CheckThread.Start()
        Else
            If CheckThread.IsAlive Then
                System.Threading.Thread.Sleep(1000)
            Else
                CheckThread = New System.Threading.Thread(AddressOf CheckMBState)
                CheckThread.IsBackground = True
                CheckThread.Start()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Reveals the "just use it" choice once the background check reports a self-activated account
    ''' while the account screen is open. The visibility guard makes this happen once, not on every
    ''' tick.
    ''' </summary>
    Private Sub timer1_Tick(sender As Object, e As System.EventArgs) Handles timer1.Tick
        ''一秒過後如果1=true 就會顯示一些東西
        If IsAutoAccount = 1 AndAlso nowStep = 1 Then
            If Me.CheckBox_JustUseIt.Visible = True Then
                Exit Sub
            End If
            Me.CheckBox_JustUseIt.Visible = True
            Me.RadioButton_GetNewAccount.Checked = True
            Me.CheckBox_TermsOfUse.Visible = True
            Me.TextBox_ArgeeService.Visible = True
        End If

    End Sub
    ''' <summary>
    ''' Runs on the background thread and writes only the result fields. States 2 to 4 settle on
    ''' "not self-activated". States 0 and 5 leave the result at -1, so GetNewAccount keeps polling.
    ''' An exception or any other state leaves the fields unchanged.
    ''' </summary>
    Private Sub CheckMBState()
        ''對ＭB做認証
        Try
            Dim R As obsaZaDLL.ServerAPI.SelfActivation_Return = SAPI.API_SelfActivation()
            Select Case R.ReturnState
                Case 0
                    IsAutoAccount = -1
                Case 1
                    ''對帳號密碼做動態短期註冊
                    IsAutoAccount = 1
                    ''寫入帳號,密碼
                    AutoAccount_UID = R.Userid
                    AutoAccount_PWD = R.UserPwd
                Case 2
                    IsAutoAccount = 0
                Case 3
                    IsAutoAccount = 0
                Case 4
                    IsAutoAccount = 0
                Case 5
                    IsAutoAccount = -1
            End Select
        Catch ex As Exception
        End Try

    End Sub
    Private Sub Form2_MouseDown(sender As System.Object, e As System.Windows.Forms.MouseEventArgs)
        ' The offset from the cursor to the window's corner, kept while the window is dragged.
        m_o = New Point(Me.Location.X - MousePosition.X, Me.Location.Y - MousePosition.Y)
    End Sub
    ''' <summary>
    ''' The title picture covers part of the form, so it forwards its mouse down to keep dragging
    ''' consistent.
    ''' </summary>
    Private Sub PictureBox_Title_MouseDown(sender As System.Object, e As System.Windows.Forms.MouseEventArgs)
        Form2_MouseDown(sender, e)
    End Sub
    ''' <summary>
    ''' While the left button is held, the form follows the cursor at the stored offset. With the
    ''' form at (100,100) and a press at (150,120), m_o is (-50,-20), and a cursor at (160,130) puts
    ''' the form at (110,110).
    ''' </summary>
    Private Sub Form2_MouseMove(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        Try
            If e.Button = Windows.Forms.MouseButtons.Left Then ' Mouse.
                Dim c As Point = MousePosition()
                c.Offset(m_o.X, m_o.Y)
                Me.Location = c
            End If

        Catch ex As Exception
        End Try

    End Sub

    Private Sub PictureBox_Title_MouseMove(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_Title.MouseMove
        Try
            If e.Button = Windows.Forms.MouseButtons.Left Then ' Mouse.
                Dim c As Point = MousePosition()
                c.Offset(m_o.X, m_o.Y)
                Me.Location = c
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Shows the pressed close image, then closes with Cancel so the caller can tell that the
    ''' wizard was abandoned.
    ''' </summary>
    Private Sub PictureBox_Close_Click(sender As System.Object, e As System.EventArgs) Handles PictureBox_Close.Click
        Dim fn As String = ""
        Dim pic As PictureBox = Nothing
        If System.IO.File.Exists(fn) Then
            Dim img As System.Drawing.Image = System.Drawing.Image.FromFile(fn)
            Me.PictureBox_Close.Image = img
        Else
            Me.PictureBox_Close.Image = My.Resources.close_down
        End If
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub PictureBox_Close_MouseLeave(sender As System.Object, e As System.EventArgs)

        Dim fn As String = ""
        Dim pic As PictureBox = Nothing
        If System.IO.File.Exists(fn) Then
            Dim img As System.Drawing.Image = System.Drawing.Image.FromFile(fn)
            Me.PictureBox_Close.Image = img
        Else
            Me.PictureBox_Close.Image = My.Resources.close
        End If
    End Sub

    ''' <summary>
    ''' The hover, press and leave images change only while the arrow is enabled, so a disabled
    ''' arrow keeps its greyed image.
    ''' </summary>
    Private Sub PictureBox_Last_MouseMove(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_Last.MouseMove
        If PictureBox_Last.Enabled Then
            Me.PictureBox_Last.Image = My.Resources.arrow_l_over
        End If
    End Sub

    Private Sub PictureBox_Last_MouseLeave(sender As System.Object, e As System.EventArgs) Handles PictureBox_Last.MouseLeave
        If PictureBox_Last.Enabled Then
            Me.PictureBox_Last.Image = My.Resources.arrow_l
        End If
    End Sub

    Private Sub PictureBox_Last_MouseDown(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_Last.MouseDown
        If PictureBox_Last.Enabled Then
            Me.PictureBox_Last.Image = My.Resources.arrow_l_down
        End If
    End Sub

    Private Sub PictureBox_Next_MouseMove(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_Next.MouseMove
        If PictureBox_Next.Enabled Then
            Me.PictureBox_Next.Image = My.Resources.arrow_r_over
        End If
    End Sub

    Private Sub PictureBox_Next_MouseLeave(sender As System.Object, e As System.EventArgs) Handles PictureBox_Next.MouseLeave
        If PictureBox_Next.Enabled Then
            Me.PictureBox_Next.Image = My.Resources.arrow_r
        End If
    End Sub

    Private Sub PictureBox_Next_MouseDown(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_Next.MouseDown
        If PictureBox_Next.Enabled Then
            Me.PictureBox_Next.Image = My.Resources.arrow_r_down
        End If
    End Sub

    ''' <summary>
    ''' Polls until PF holds a complete login that is not the self-activated account. Then it leaves
    ''' the wizard with that login. The timer is stopped during the check so ticks cannot overlap.
    ''' </summary>
    Private Sub LoginCheckTimer_Tick(sender As Object, e As System.EventArgs) Handles LoginCheckTimer.Tick
        LoginCheckTimer.Stop()
        If PF.USERID_Is_Null Or PF.userPassword_Is_Null Then
            LoginCheckTimer.Start()
        ElseIf PF.UserIdIsAutoAccount = True Then
            LoginCheckTimer.Start()
        Else
            LeaveWizard()
        End If
    End Sub

    ''' <summary>
    ''' URLs ending in "?v=" get PF's encoded web authentication string appended before
    ''' Process.Start opens them. Failures are ignored.
    ''' </summary>
    Private Sub LinkLabel_LoginLock_LinkClicked(sender As System.Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel_LoginLock.LinkClicked
        Try
            Dim strURL As String = e.Link.LinkData
            If strURL.EndsWith("?v=") Then
                strURL = strURL & PF.UrlEncodeWebAuthenString()
            End If
            System.Diagnostics.Process.Start(strURL)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' As with the other boxes, both KeyPress and TextChanged revalidate, so the form reacts to
    ''' pasted text as well as to typed text.
    ''' </summary>
    Private Sub TextBox_OTP_KeyPress(sender As System.Object, e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox_OTP.KeyPress
        CheckLoginForm()
    End Sub

    Private Sub TextBox_OTP_TextChanged(sender As System.Object, e As System.EventArgs) Handles TextBox_OTP.TextChanged
        CheckLoginForm()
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

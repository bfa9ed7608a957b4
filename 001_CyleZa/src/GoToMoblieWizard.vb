''' <summary>
''' Runs a three-page setup wizard: an intro page, a login or new-account page, and a final page
''' with two app-store links. The page is chosen by nowStep and drawn by LoadStep. Next and Last
''' change nowStep, but Next first runs NextClickHandle, which on the login page checks the input
''' and calls Login or GetNewAccount against SAPI. Stored credentials live in PF in an "Encrypt:"
''' form with two encryption layers, the outer one keyed by the PC id. A background thread
''' (CheckMBState) publishes an auto-account result through IsAutoAccount and the AutoAccount
''' fields, while LoginCheckTimer polls PF for credentials stored elsewhere. PF and SAPI must be
''' assigned before the form loads, because Load calls them outside any Try.
''' </summary>
Public Class GoToMoblieWizard

    ''' <summary>
    ''' Shared helper object used for wording, registry flags, logging and the stored credentials.
    ''' </summary>
    Public PF As obsaZaDLL.PublicFunction
    ''' <summary>
    ''' Server connection used for login, registration and the auto-account query.
    ''' </summary>
    Public SAPI As obsaZaDLL.ServerAPI
    ''' <summary>
    ''' Current page: zero or below is the intro, 1 is login, 2 is the final page. LoadStep leaves
    ''' the layout unchanged for any larger value.
    ''' </summary>
    Public nowStep As Integer = 0

    ''' <summary>
    ''' Created the first time Load_StepLogin runs and reused after that. Each LoadStep stops it, so
    ''' it only ticks while the login page is showing; it is disposed when the form closes.
    ''' </summary>
    Private WithEvents LoginCheckTimer As System.Windows.Forms.Timer
    ''' <summary>
    ''' Last result code from Login, with "" meaning no failure is pending. ChangeLoginView reads it
    ''' to decide whether to show the OTP box or the lock link.
    ''' </summary>
    Private LoginFailState As String = ""

    ''' <summary>
    ''' The MouseDown handlers are attached by hand, so a drag can start on either the form or the
    ''' title picture; the MouseMove handlers use Handles.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        AddHandler Me.MouseDown, AddressOf Form2_MouseDown
        AddHandler PictureBox_Title.MouseDown, AddressOf PictureBox_Title_MouseDown
    End Sub

    ''' <summary>
    ''' Sets the title, picks the first page, draws it, and may start the auto-account check. Each
    ''' step has its own Try, so a failure in one does not skip the later ones.
    ''' </summary>
    Private Sub GalviZoWizard_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Me.Text = AP_Name
        Catch ex As Exception
        End Try
        Try
            ' If PF says the wizard already ran under this registry key and app name, the form
            ' opens straight on the final page.
            If PF.CheckFunctionWizardHadRun(RegKey_Name, AP_Name, "") Then
                nowStep = 2
            End If
        Catch ex As Exception
        End Try
        Try
            LoadStep()
        Catch ex As Exception
        End Try
        ' A stored id of the form "Encrypt:<data>" is decrypted in the reverse order of
        ' GetNewAccount: first the layer keyed by the PC id, then the inner layer. An id without
        ' the prefix is used as it is.
        Dim m_CRijndael As New obsaZaDLL.CRijndael()
        Dim Criptograph As String = ""
        Dim mac As String = PF.GetPC_ID()
        Criptograph = PF.USERID
        If Criptograph.Split(":").GetValue(0) = "Encrypt" Then
            Criptograph = m_CRijndael.StringDecrypt(m_CRijndael.StringDecrypt(Criptograph.Split(":").GetValue(1), mac), "")
        End If
        m_CRijndael = Nothing
        ' The auto-account check starts here only when no user id is stored, so its result may be
        ' ready before the user asks for a new account.
        If Criptograph = "" Then
            Try
                RunAutoAccountCheckThread()
            Catch ex As Exception
            End Try
        End If
        Try
            ' Setting TopMost and then clearing it brings the window to the front without keeping
            ' it above other windows.
            Me.TopMost = True
            Me.TopMost = False
        Catch ex As Exception

        End Try
        PF.ChangeFormLabelFontToSystemFort(Me)
    End Sub

    ''' <summary>
    ''' Advances only when NextClickHandle accepts the current page. Example: on the intro page with
    ''' no stored user id and no web connection, nowStep goes 0 to 1, the network message is shown,
    ''' and nowStep is put back to 0 before LoadStep can run.
    ''' </summary>
    Private Sub PictureBox_Next_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox_Next.Click
        Try
            If NextClickHandle() = True Then
                nowStep = nowStep + 1
                If nowStep = 1 Then
                    If PF.USERID.Length = 0 AndAlso PF.IsConnectionToWWW() = False Then
                        MsgBox(PF.GetWording("Msg_neterror_checkconn", True), MsgBoxStyle.OkOnly, PF.GetWording("BrivetixStorageNewName", True))
                        nowStep = nowStep - 1
                        Exit Sub
                    End If
                End If
                LoadStep()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' There is no bounds check here. Last is disabled on the intro page, and LoadStep treats any
    ''' value at or below zero as the intro.
    ''' </summary>
    Private Sub PictureBox_Last_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox_Last.Click
        nowStep = nowStep - 1
        LoadStep()
    End Sub

    ''' <summary>
    ''' Only page 1 is validated; every other page returns True. The result decides whether the Next
    ''' click moves the wizard forward.
    ''' </summary>
    Private Function NextClickHandle() As Boolean
        Dim re As Boolean = False
        ' In new-account mode every problem is collected into one message, so the user sees all of
        ' them at once.
        If nowStep = 1 Then
            If RadioButton_GetNewAccount.Checked Then
                Dim msg As String = ""
                If TextBox_Username.Text.Length < 3 Then
                    ' The IIf adds a line break only when msg already holds text. The three email
                    ' branches add the same wording, so that wording appears at most once.
                    msg = IIf(msg = "", "", msg + vbCrLf) & PF.GetWording("FormSetAccountInfo_emailMsg", True)
                ElseIf TextBox_Username.Text.Trim.IndexOf("@") > 1 = False Then
                    msg = IIf(msg = "", "", msg + vbCrLf) & PF.GetWording("FormSetAccountInfo_emailMsg", True)
                Else
                    If Trim(TextBox_Username.Text.Trim.Split("@").GetValue(1)).IndexOf(".") <= 0 Then
                        msg = IIf(msg = "", "", msg + vbCrLf) & PF.GetWording("FormSetAccountInfo_emailMsg", True)
                    End If
                End If
                ' The length is counted before trimming, while the comparison with the confirm box
                ' uses trimmed text. In this mode TextBox_EmailConfirm is the masked
                ' password-confirmation field set up by ChangeLoginView.
                If TextBox_Password.Text.Length < 8 Then
                    msg = IIf(msg = "", "", msg + vbCrLf) & PF.GetWording("FormSetAccountInfo_Label_Help7", True)
                End If
                If TextBox_Password.Text.Trim <> TextBox_EmailConfirm.Text.Trim Then
                    msg = IIf(msg = "", "", msg + vbCrLf) & PF.GetWording("FormSetAccountInfo_pwdMsg", True)
                End If
                If msg <> "" Then
                    MsgBox(msg, MsgBoxStyle.OkOnly, PF.GetWording("BrivetixStorageNewName", True))
                    re = False
                Else
                    re = GetNewAccount()
                End If
            ElseIf RadioButton_HadAccount.Checked Then
                ' In existing-account mode, blank fields get the generic login-failure message and
                ' the wizard stays on the page.
                If TextBox_Username.Text.Trim = "" Or TextBox_Password.Text.Trim = "" Then
                    MsgBox(PF.GetWording("FormLogin_Label_Loginfail", True), MsgBoxStyle.OkOnly, AP_Name)
                Else
                    ' An OTP is sent only when its box is visible, which ChangeLoginView arranges
                    ' after a "504" result.
                    If TextBox_OTP.Visible Then
                        LoginFailState = Login(TextBox_Username.Text.Trim(), TextBox_Password.Text.Trim(), TextBox_OTP.Text)
                    Else
                        LoginFailState = Login(TextBox_Username.Text.Trim(), TextBox_Password.Text.Trim())
                    End If
                    If LoginFailState = "0" Then
                        re = True
                    ElseIf LoginFailState = "252" Then
                        ' On "252", the resend-email dialog is shown. Each time the user confirms
                        ' it, the login is retried. The loop ends when the result is no longer
                        ' "252" or the user declines, and only a final "0" moves the wizard on.
                        If PF.ShowReSendEmailDialog(TextBox_Username.Text.Trim(), SAPI) = True Then
                            If TextBox_OTP.Visible Then
                                LoginFailState = Login(TextBox_Username.Text.Trim(), TextBox_Password.Text.Trim(), TextBox_OTP.Text)
                            Else
                                LoginFailState = Login(TextBox_Username.Text.Trim(), TextBox_Password.Text.Trim())
                            End If
                            While LoginFailState = "252"
                                If PF.ShowReSendEmailDialog(TextBox_Username.Text.Trim(), SAPI) = True Then
                                    If TextBox_OTP.Visible Then
                                        LoginFailState = Login(TextBox_Username.Text.Trim(), TextBox_Password.Text.Trim(), TextBox_OTP.Text)
                                    Else
                                        LoginFailState = Login(TextBox_Username.Text.Trim(), TextBox_Password.Text.Trim())
                                    End If
                                Else
                                    Exit While
                                End If
                            End While
                        End If
                        If LoginFailState = "0" Then
                            re = True
                        Else
                            re = False
                        End If
                    Else
                        ' For any other code, the login view is rebuilt from LoginFailState, which
                        ' may show the OTP box or the lock link, and the page stays put.
                        ChangeLoginView()
                        re = False
                    End If
                End If
            End If
        Else
            re = True
        End If
        Return re
    End Function

    ''' <summary>
    ''' Waits for the auto-account check, registers the account, stores the credentials, and logs in
    ''' with them. It returns True only when the final login result is "0".
    ''' </summary>
    Private Function GetNewAccount() As Boolean
        Dim i As Integer = 0
        ' Runs at most six passes. While a check thread is alive, each pass sleeps one second
        ' inside RunAutoAccountCheckThread; if the thread has ended with -1, it starts a new one.
        Do
            If IsAutoAccount = -1 Then
                RunAutoAccountCheckThread()
            ElseIf IsAutoAccount >= 0 Then
                Exit Do
            End If
            i += 1
            If i > 5 Then Exit Do
        Loop
        ' States 0 and 5, an exception or a slow server all leave IsAutoAccount at -1.
        ' Registration then gives up silently, because only states 1 to 4 set a value of 0 or
        ' above.
        If IsAutoAccount = -1 Then
            Return False
        End If
        ' The window title, set from AP_Name in Load, is passed as the third registration
        ' argument.
        If SAPI.NewRegister(TextBox_Username.Text.Trim(), TextBox_Password.Text.Trim(), Me.Text) = True Then
            Dim m_CRijndael As New obsaZaDLL.CRijndael()
            Dim mac As String = PF.GetPC_ID()
            ' Both values get two encryption layers, the outer one keyed by the PC id, and the
            ' "Encrypt:" prefix so that Load and LoadStep recognise and reverse them.
            PF.USERID = "Encrypt:" + m_CRijndael.StringEncrypt(m_CRijndael.StringEncrypt(TextBox_Username.Text.Trim(), ""), mac)
            PF.userPassword = "Encrypt:" + m_CRijndael.StringEncrypt(m_CRijndael.StringEncrypt(TextBox_Password.Text.Trim(), ""), mac)
            m_CRijndael = Nothing
            LoginFailState = Login(TextBox_Username.Text.Trim(), TextBox_Password.Text.Trim())
            ' Success needs nothing extra here; the check after the branch returns True.
            If LoginFailState = "0" Then
            ElseIf LoginFailState = "252" Then
                If PF.ShowReSendEmailDialog(TextBox_Username.Text.Trim(), SAPI) = True Then
                    LoginFailState = Login(TextBox_Username.Text.Trim(), TextBox_Password.Text.Trim())
                    While LoginFailState = "252"
                        If PF.ShowReSendEmailDialog(TextBox_Username.Text.Trim(), SAPI) Then
                            LoginFailState = Login(TextBox_Username.Text.Trim(), TextBox_Password.Text.Trim())
                        Else
                            Exit While
                        End If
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
    ''' Both keys are under HKEY_CURRENT_USER. CreateSubKey opens an existing key or creates it, so
    ''' a missing source becomes an empty key and nothing is copied.
    ''' </summary>
    Private Sub CopyRegKeyAToB(ByVal RegA As String, ByVal RegB As String)
        'Copy a registry key, it will also copy subkeys and all the values recursively.
        Dim rA As Microsoft.Win32.RegistryKey
        Dim rB As Microsoft.Win32.RegistryKey
        rA = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(RegA, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        rB = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(RegB, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        'copy the values from A To B
        Dim sa() As String = rA.GetValueNames
        Dim ix As Integer
        For ix = 0 To sa.Length - 1
            rB.SetValue(sa(ix), rA.GetValue(sa(ix))) 'remember the values
        Next
        rB = Nothing

        ' Subkey names are read before the source handle is released. The recursion then goes one
        ' level deeper per subkey, so its depth equals the depth of the tree.
        Dim ka() As String = rA.GetSubKeyNames
        rA = Nothing
        ' A backslash is added between parent and child only when the parent path does not already
        ' end with one.
        For ix = 0 To ka.Length - 1
            'Important: recursive call
            CopyRegKeyAToB(IIf(RegA.EndsWith("\"), RegA & ka(ix), RegA & "\" & ka(ix)), IIf(RegB.EndsWith("\"), RegB & ka(ix), RegB & "\" & ka(ix)))
        Next
    End Sub

    ''' <summary>
    ''' The timer is stopped first, so only the login page (through Load_StepLogin) restarts it.
    ''' Page 1 may skip the login form entirely when usable credentials are already stored.
    ''' </summary>
    Private Sub LoadStep()
        Try
            If Not LoginCheckTimer Is Nothing Then LoginCheckTimer.Stop()
        Catch ex As Exception
        End Try

        If nowStep <= 0 Then
            Load_Step1()
        ElseIf nowStep = 1 Then
            ' The id and password are decrypted in the same way as in Load. Values without the
            ' "Encrypt:" prefix are used unchanged.
            Dim m_CRijndael As New obsaZaDLL.CRijndael()
            Dim Criptograph As String = ""
            Dim UserPwd As String = ""
            Dim mac As String = PF.GetPC_ID()
            Criptograph = PF.USERID
            UserPwd = PF.userPassword
            If Criptograph.Split(":").GetValue(0) = "Encrypt" Then
                Criptograph = m_CRijndael.StringDecrypt(m_CRijndael.StringDecrypt(Criptograph.Split(":").GetValue(1), mac), "")
            End If
            If UserPwd.Split(":").GetValue(0) = "Encrypt" Then
                UserPwd = m_CRijndael.StringDecrypt(m_CRijndael.StringDecrypt(UserPwd.Split(":").GetValue(1), mac), "")
            End If
            ' The login form is skipped only when both values are non-empty and the id does not
            ' start with "@@". Ids starting with "@@" are treated like missing credentials.
            If Criptograph.Length > 0 And UserPwd.Length > 0 And Not Criptograph.StartsWith("@@") Then
                Load_Step2()
                ' Recording the wizard as run makes the next Load open on page 2.
                PF.SetFunctionWizardHadRun(RegKey_Name, AP_Name, "")
                PF.IsAgreeService = True
            Else
                ' If the background check returned an id starting with "@@", IsAutoAccount is set
                ' to 1 before the login form is shown.
                If AutoAccount_UID.StartsWith("@@") Then
                    Criptograph = AutoAccount_UID
                    UserPwd = AutoAccount_PWD
                    IsAutoAccount = 1
                End If
                Load_StepLogin()
                CheckLoginForm()
            End If
        ElseIf nowStep = 2 Then
            Load_Step2()
            PF.SetFunctionWizardHadRun(RegKey_Name, AP_Name, "")
            PF.IsAgreeService = True
        End If
    End Sub

    ''' <summary>
    ''' Lays out the intro page: the text at (45,150), both panels hidden, and Last disabled so
    ''' nowStep cannot drop below zero from here.
    ''' </summary>
    Private Sub Load_Step1()
        PictureBox_Close.Visible = True

        Me.BackgroundImage = My.Resources.guide_step1_bg
        Label_Title.Text = PF.GetWording("Mobileapp_guide_step1_title", True)
        RichTextBox_Text.Text = PF.GetWording("Mobileapp_guide_step1_text", True)
        RichTextBox_Text.Location = New System.Drawing.Point(45, 150)
        RichTextBox_Text.Visible = True
        RichTextBox_Text.Visible = True
        Panel_Step2.Visible = False
        Panel_Login.Location = New System.Drawing.Point(45, 150)
        Panel_Login.Visible = False
        PictureBox_Last.Enabled = False
        PictureBox_Last.Image = My.Resources.arrow_l_disable
        PictureBox_Next.Enabled = True
        PictureBox_Next.Image = My.Resources.arrow_r
    End Sub

    ''' <summary>
    ''' Lays out the final page. Both arrows are disabled and hidden, so the close box is the only
    ''' way out. Both LoadStep and LoginCheckTimer_Tick can call it.
    ''' </summary>
    Private Sub Load_Step2()
        PictureBox_Close.Visible = True

        Me.BackgroundImage = My.Resources.guide_step1_bg
        Label_Title.Text = PF.GetWording("Mobileapp_guide_step2_title", True)
        RichTextBox_Text.Text = ""
        ' The text box is moved to the form's bottom-right corner instead of being hidden, and its
        ' text is emptied.
        RichTextBox_Text.Location = New System.Drawing.Point(Me.Width - 1, Me.Height - 1) '暫時隱藏
        RichTextBox_Text.Visible = True

        Label_Apple_title.Text = PF.GetWording("Mobileapp_guide_step2_link1", True)
        ' The link range covers the whole label text, so a click anywhere on the label fires
        ' LinkClicked.
        Label_Apple_title.Links.Add(0, Label_Apple_title.Text.Length)
        Label_Apple.Text = PF.GetWording("Mobileapp_guide_step2_text1", True)
        Label_Apple2.Text = PF.GetWording("Mobileapp_guide_step2_text4", True)
        Label_Android_title.Text = PF.GetWording("Mobileapp_guide_step2_link2", True)
        Label_Android_title.Links.Add(0, Label_Android_title.Text.Length)
        Label_Android.Text = PF.GetWording("Mobileapp_guide_step2_text2", True)
        Label_Android2.Text = PF.GetWording("Mobileapp_guide_step2_text3", True)

        Panel_Step2.Location = New System.Drawing.Point(45, 150)
        Panel_Step2.Visible = True
        Panel_Login.Location = New System.Drawing.Point(45, 150)
        Panel_Login.Visible = False

        PictureBox_Last.Enabled = False
        PictureBox_Last.Image = My.Resources.arrow_l_disable
        PictureBox_Last.Visible = False
        PictureBox_Next.Enabled = False
        PictureBox_Next.Image = My.Resources.arrow_r_disable
        PictureBox_Next.Visible = False
        PictureBox_Close.Visible = True
        ' Forces an immediate repaint, because the timer may call this method outside the normal
        ' click flow.
        Me.Refresh()
    End Sub

    Private Sub Label_Apple_title_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles Label_Apple_title.LinkClicked
        Try
            ' Opens the link through the shell's default handler; any failure is ignored.
            System.Diagnostics.Process.Start("http://itunes.apple.com/us/app/briveria-webstorage/id390124521?mt=8")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Label_Android_title_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label_Android_title.Click
        Try
            System.Diagnostics.Process.Start("https://market.android.com/details?id=com.obsaza.asuswebstorage")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Lays out the login page and starts the polling timer. The terms checkbox and agreement text
    ''' are visible only in new-account mode.
    ''' </summary>
    Private Sub Load_StepLogin()
        PictureBox_Close.Visible = True

        Label_Title.Text = PF.GetWording("Guide_stepLogin_title", True)
        Label_Title.Visible = True
        RichTextBox_Text.Text = ""
        RichTextBox_Text.Location = New System.Drawing.Point(Me.Width - 1, Me.Height - 1) '暫時隱藏
        RichTextBox_Text.Visible = False
        Panel_Step2.Visible = False
        Panel_Login.Location = New System.Drawing.Point(40, 150)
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
        PictureBox_Next.Enabled = True
        PictureBox_Next.Image = My.Resources.arrow_r

        CheckBox_TermsOfUse.Visible = False
        TextBox_ArgeeService.Visible = False
        If RadioButton_GetNewAccount.Checked Then
            CheckBox_TermsOfUse.Visible = True
            TextBox_ArgeeService.Visible = True
        End If
        Try
            ' The timer is created once, with PF's interval, and reused. Setting Enabled starts
            ' it, and Start also covers the later reuses.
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
    ''' Returns the server's code as text: "0" means success, and "" means blank input or an
    ''' exception before a code was returned. Any open token is released first, so each attempt
    ''' starts fresh.
    ''' </summary>
    Private Function Login(ByVal inUserId As String, ByVal inUserPwd As String, Optional ByVal OTP As String = "") As String
        Dim re As String = ""
        Try
            Dim ForceChange As Boolean = False
            If SAPI.IsConnected() Then
                SAPI.API_ReleaseToken()
            End If
            ' Blank input jumps past the IsAgreeService check and returns "" without contacting
            ' the server.
            If inUserId.Trim() = "" Or inUserPwd.Trim() = "" Then
                GoTo Exit1
            End If
            Try
                SAPI.NowUserID = inUserId
                SAPI.NowUserPassword = inUserPwd
            Catch ex As Exception

            End Try
            PF.debugLog(obsaZaDLL.PublicFunction.debugType.information, My.Application.Info.AssemblyName & " Login UserID:" & SAPI.NowUserID)
            re = SAPI.API_RequestToken_New(OTP, True)
            If re.Trim() = "0" Then
                LoginFailState = ""
                PF.LoginFlag = True
            Else
                ' Messages appear only when a network is available. With no network, the code is
                ' returned without any message.
                If My.Computer.Network.IsAvailable Then
                    If SAPI.RequestTokenServerError Then
                        PF.debugLog(obsaZaDLL.PublicFunction.debugType.err, My.Application.Info.AssemblyName & " Login Server Error.")
                        MsgBox(PF.GetWording("Msg_NotConnection", True), MsgBoxStyle.OkOnly, AP_Name)
                    ElseIf re = "504" Then
                        PF.debugLog(obsaZaDLL.PublicFunction.debugType.err, My.Application.Info.AssemblyName & " Login OTP Need.")
                        If OTP.Trim() <> "" Then
                            MsgBox(PF.GetWording("otp.authfail", True), MsgBoxStyle.OkOnly, AP_Name)
                        End If
                    ElseIf re = "252" Then
                        PF.debugLog(obsaZaDLL.PublicFunction.debugType.err, My.Application.Info.AssemblyName & " Need Check Email.")
                    Else
                        PF.debugLog(obsaZaDLL.PublicFunction.debugType.err, My.Application.Info.AssemblyName & " Login UID/PWD Error.")
                        MsgBox(PF.GetWording("FormLogin_Label_Loginfail", True), MsgBoxStyle.OkOnly, AP_Name)
                    End If
                End If
            End If
        Catch ex As Exception
            PF.debugLog(obsaZaDLL.PublicFunction.debugType.err, My.Application.Info.AssemblyName & " Login Err:" & ex.Message)
        End Try

        ' After any attempt that reached the server, a connected SAPI marks the service as agreed.
        If SAPI.IsConnected() Then
            PF.IsAgreeService = True
        End If
Exit1:
        Return re
    End Function

    ''' <summary>
    ''' Colours the fields red or black to flag problems, then decides whether Next is enabled. The
    ''' colouring never blocks anything by itself.
    ''' </summary>
    Private Sub CheckLoginForm()
        Try
            If RadioButton_HadAccount.Checked Then
                Label_Username.Text = PF.GetWording("TabPage_AccountInfo_accountname", True)
                Label_Username.ForeColor = Drawing.Color.Black
                Label_Password.ForeColor = Drawing.Color.Black
                Label_Email.ForeColor = Drawing.Color.Black
                Label_EmailConfirm.ForeColor = Drawing.Color.Black
                TextBox_Username.ForeColor = Drawing.Color.Black
                TextBox_Password.ForeColor = Drawing.Color.Black
            Else
                Label_Username.Text = PF.GetWording("Form_register_WebStorage_ID_email", True)
                If TextBox_Username.Text.Length < 3 Then
                    Label_Username.ForeColor = Drawing.Color.Red
                Else
                    Label_Username.ForeColor = Drawing.Color.Black
                End If
                If TextBox_Password.Text.Length < 8 Then
                    Label_Password.ForeColor = Drawing.Color.Red
                Else
                    Label_Password.ForeColor = Drawing.Color.Black
                End If
                If TextBox_Username.Text.Trim.IndexOf("@") > 1 Then
                    Dim ii As Integer = TextBox_Username.Text.Trim.IndexOf(".", TextBox_Username.Text.Trim.IndexOf("@"))
                    If ii > 0 And ii < TextBox_Username.Text.Trim.Length - 1 Then
                        TextBox_Username.ForeColor = Drawing.Color.Black
                        Label_Username.ForeColor = Drawing.Color.Black
                    Else
                        TextBox_Username.ForeColor = Drawing.Color.Red
                        Label_Username.ForeColor = Drawing.Color.Red
                    End If
                Else
                    TextBox_Username.ForeColor = Drawing.Color.Red
                    Label_Username.ForeColor = Drawing.Color.Red
                End If
                ' The confirm label turns black only when the confirm box is non-empty and matches
                ' the password after trimming.
                If TextBox_Password.Text.Trim = TextBox_EmailConfirm.Text.Trim And TextBox_EmailConfirm.Text.Trim.Length > 0 Then
                    Label_EmailConfirm.ForeColor = Drawing.Color.Black
                Else
                    Label_EmailConfirm.ForeColor = Drawing.Color.Red
                End If
            End If

            Dim re As Boolean = False
            ' re is worked out for both modes, but it gates Next only in existing-account mode.
            ' There it needs at least 3 trimmed username characters and a non-blank password.
            If RadioButton_HadAccount.Checked Then
                If TextBox_Username.Text.Trim = "" Or TextBox_Password.Text.Trim = "" Then
                    re = False
                Else
                    If TextBox_Username.Text.Trim.Length < 3 Then
                        re = False
                    ElseIf TextBox_Password.Text.Trim.Length < 1 Then
                        re = False

                    Else
                        re = True
                    End If
                End If
            Else
                If TextBox_Username.Text.Trim = "" Or TextBox_Password.Text.Trim = "" _
                    Or TextBox_EmailConfirm.Text.Trim = "" Then
                    re = False
                ElseIf TextBox_Password.Text.Trim <> TextBox_EmailConfirm.Text.Trim() Then
                    re = False
                Else
                    If TextBox_Username.Text.Trim.Length < 3 Then
                        re = False
                    ElseIf TextBox_Password.Text.Trim.Length < 8 Then
                        re = False
                    ElseIf TextBox_Username.Text.Trim.IndexOf("@") > 1 Then
                        Dim ii As Integer = TextBox_Username.Text.Trim.IndexOf(".", TextBox_Username.Text.Trim.IndexOf("@"))
                        If ii > 0 And ii < TextBox_Username.Text.Trim.Length - 1 Then
                            re = True
                        Else
                            re = False
                        End If
                    Else
                        re = False
                    End If
                End If
            End If
            Try
                ' The OTP text is trimmed in place. A code shorter than 8 characters turns red,
                ' but this does not affect whether Next is enabled.
                TextBox_OTP.Text = TextBox_OTP.Text.Trim()

                If TextBox_OTP.Text.Length >= 8 Then
                    Label_OTP.ForeColor = System.Drawing.Color.Black
                    TextBox_OTP.ForeColor = System.Drawing.Color.Black
                Else
                    Label_OTP.ForeColor = System.Drawing.Color.Red
                    TextBox_OTP.ForeColor = System.Drawing.Color.Red
                End If
            Catch ex As Exception

            End Try
            If RadioButton_HadAccount.Checked Then
                PictureBox_Next.Enabled = re
            Else
                ' In new-account mode, Next follows only the terms checkbox; the full checks run
                ' later in NextClickHandle.
                PictureBox_Next.Enabled = CheckBox_TermsOfUse.Checked
            End If
            If PictureBox_Next.Enabled Then
                PictureBox_Next.Image = My.Resources.arrow_r
            Else
                PictureBox_Next.Image = My.Resources.arrow_r_disable
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub CheckBox_TermsOfUse_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox_TermsOfUse.CheckedChanged
        CheckLoginForm()
    End Sub

    ''' <summary>
    ''' KeyPress fires before the character reaches the box, so this pass sees the old text; the
    ''' TextChanged handlers below revalidate with the new text. Typing a username also clears
    ''' LoginFailState, so a stale OTP or lock state is not shown again.
    ''' </summary>
    Private Sub TextBox_Username_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox_Username.KeyPress
        LoginFailState = ""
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

    Private Sub TextBox_Username_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox_Username.TextChanged
        CheckLoginForm()
    End Sub

    Private Sub TextBox_Password_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox_Password.TextChanged
        CheckLoginForm()
    End Sub

    Private Sub TextBox_PssswordConfirm_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox_EmailConfirm.TextChanged
        CheckLoginForm()
    End Sub

    Private Sub TextBox_Email_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox_Email.TextChanged
        CheckLoginForm()
    End Sub

    ''' <summary>
    ''' Switching modes raises CheckedChanged on both radio buttons, so the view is rebuilt and
    ''' revalidated on each of them.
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
    ''' Both modes share the same controls. In new-account mode, the confirm box becomes a masked
    ''' password confirmation and the terms box is unchecked, so Next stays disabled until the user
    ''' accepts.
    ''' </summary>
    Private Sub ChangeLoginView()
        If RadioButton_GetNewAccount.Checked Then
            Label_Username.Visible = True
            TextBox_Username.Visible = True
            Label_Password.Visible = True
            TextBox_Password.Visible = True
            Label_EmailConfirm.Text = PF.GetWording("Form_register_confirm_password", True)
            Label_EmailConfirm.Visible = True
            TextBox_EmailConfirm.PasswordChar = "*"
            TextBox_EmailConfirm.Visible = True
            Label_Email.Visible = False
            TextBox_Email.Visible = False
            CheckBox_TermsOfUse.Enabled = True
            CheckBox_TermsOfUse.Checked = False

            Label_OTP.Visible = False
            TextBox_OTP.Visible = False
            LinkLabel_LoginLock.Visible = False
            LinkLabel_LoginLock.Visible = False

            CheckBox_TermsOfUse.Visible = True
            TextBox_ArgeeService.Visible = True
        End If

        If RadioButton_HadAccount.Checked Then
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
            ' Existing accounts need no acceptance. The box is forced on, and the hidden confirm
            ' and email fields are emptied so they cannot fail validation.
            CheckBox_TermsOfUse.Enabled = False
            CheckBox_TermsOfUse.Checked = True

            CheckBox_TermsOfUse.Visible = False
            TextBox_ArgeeService.Visible = False

            ' The OTP fields take the place of the hidden confirm fields, and the lock link takes
            ' the place of the email label.
            If LoginFailState <> "" Then
                LinkLabel_LoginLock.Top = Label_Email.Top
                LinkLabel_LoginLock.Left = Label_Email.Left
                LinkLabel_LoginLock.Width = 195
                LinkLabel_LoginLock.Height = 80
                Label_OTP.Left = Label_EmailConfirm.Left
                Label_OTP.Top = Label_EmailConfirm.Top
                TextBox_OTP.Left = TextBox_EmailConfirm.Left
                TextBox_OTP.Top = TextBox_EmailConfirm.Top

                ' "504" shows an empty OTP box, and the next Login call then sends its text. "505"
                ' and "508" show the lock link instead.
                If LoginFailState = "504" Then
                    TextBox_OTP.Text = ""
                    Label_OTP.Visible = True
                    TextBox_OTP.Visible = True
                    LinkLabel_LoginLock.Visible = False
                ElseIf LoginFailState = "505" Then
                    LinkLabel_LoginLock.Links.Clear()
                    LinkLabel_LoginLock.Text = PF.GetWording("otp.lockedup", True) + vbCrLf + PF.GetWording("otp.unlock", True)
                    ' The link data is a wording entry used as the target address, which
                    ' LinkLabel_LoginLock_LinkClicked opens.
                    LinkLabel_LoginLock.Links.Add(0, LinkLabel_LoginLock.Text.Length, PF.GetWording("URL_OTP_Unlock", True))
                    Label_OTP.Visible = False
                    TextBox_OTP.Visible = False
                    LinkLabel_LoginLock.Visible = True
                ElseIf LoginFailState = "508" Then
                    LinkLabel_LoginLock.Links.Clear()
                    LinkLabel_LoginLock.Visible = True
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
    End Sub

    Private Sub TextBox_OTP_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox_OTP.KeyPress
        CheckLoginForm()
    End Sub

    Private Sub TextBox_OTP_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox_OTP.TextChanged
        CheckLoginForm()
    End Sub

    Private m_o As System.Drawing.Point

    Private Sub Form2_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' The offset from the cursor to the window's corner, kept while the window is dragged.
        m_o = New System.Drawing.Point(Me.Location.X - MousePosition.X, Me.Location.Y - MousePosition.Y)
    End Sub

    Private Sub PictureBox_Title_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Form2_MouseDown(sender, e)
    End Sub

    ''' <summary>
    ''' The new location is the cursor position plus the saved offset, so the grab point stays under
    ''' the cursor. Example: window at (100,100) and press at (150,120) give an offset of (-50,-20);
    ''' moving the cursor to (200,130) puts the window at (150,110).
    ''' </summary>
    Private Sub Form2_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        Try
            If e.Button = Windows.Forms.MouseButtons.Left Then
                Dim tmp As Drawing.Point = Control.MousePosition
                tmp.Offset(m_o.X, m_o.Y)
                Me.Location = tmp
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Same drag rule as Form2_MouseMove, for drags that start on the title picture.
    ''' </summary>
    Private Sub PictureBox_Title_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_Title.MouseMove
        Try
            If e.Button = Windows.Forms.MouseButtons.Left Then
                Dim tmp As Drawing.Point = Control.MousePosition
                tmp.Offset(m_o.X, m_o.Y)
                Me.Location = tmp
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The timer is stopped and released first so no tick runs against a disposed form.
    ''' </summary>
    Private Sub _FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            If Not LoginCheckTimer Is Nothing Then
                LoginCheckTimer.Stop()
                LoginCheckTimer.Dispose()
                LoginCheckTimer = Nothing
            End If
            Me.Dispose()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Shows the pressed close image, then closes with Cancel so a caller using ShowDialog sees the
    ''' wizard as dismissed.
    ''' </summary>
    Private Sub PictureBox_Close_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox_Close.Click
        Dim tmpPath As String = ""
        Dim btn As System.Windows.Forms.PictureBox = Nothing
        If IO.File.Exists(tmpPath) Then
            Dim tmp_image As System.Drawing.Image = System.Drawing.Image.FromFile(tmpPath)
            PictureBox_Close.Image = tmp_image
        Else
            PictureBox_Close.Image = My.Resources.close_down
        End If
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub PictureBox_Close_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim tmpPath As String = ""
        Dim btn As System.Windows.Forms.PictureBox = Nothing
        If IO.File.Exists(tmpPath) Then
            Dim tmp_image As System.Drawing.Image = System.Drawing.Image.FromFile(tmpPath)
            PictureBox_Close.Image = tmp_image
        Else
            PictureBox_Close.Image = My.Resources.close
        End If
    End Sub

    ''' <summary>
    ''' The hover and press images on both arrows change only while the arrow is enabled, so a
    ''' disabled arrow keeps its grey image.
    ''' </summary>
    Private Sub PictureBox_Last_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_Last.MouseMove
        If PictureBox_Last.Enabled Then
            PictureBox_Last.Image = My.Resources.arrow_l_over
        End If
    End Sub

    Private Sub PictureBox_Last_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBox_Last.MouseLeave
        If PictureBox_Last.Enabled Then
            PictureBox_Last.Image = My.Resources.arrow_l
        End If
    End Sub

    Private Sub PictureBox_Last_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_Last.MouseDown
        If PictureBox_Last.Enabled Then
            PictureBox_Last.Image = My.Resources.arrow_l_down
        End If
    End Sub

    Private Sub PictureBox_Next_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_Next.MouseMove
        If PictureBox_Next.Enabled Then
            PictureBox_Next.Image = My.Resources.arrow_r_over
        End If
    End Sub

    Private Sub PictureBox_Next_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBox_Next.MouseLeave
        If PictureBox_Next.Enabled Then
            PictureBox_Next.Image = My.Resources.arrow_r
        End If
    End Sub

    Private Sub PictureBox_Next_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_Next.MouseDown
        If PictureBox_Next.Enabled Then
            PictureBox_Next.Image = My.Resources.arrow_r_down
        End If
    End Sub

    ''' <summary>
    ''' At most one auto-account thread is tracked here; RunAutoAccountCheckThread replaces it once
    ''' it has ended.
    ''' </summary>
    Private CheckThread As System.Threading.Thread
    ''' <summary>
    ''' -1 means no usable result yet, 0 means registration may go ahead, and 1 means the server
    ''' returned an account in the two fields below. CheckMBState writes these values on its
    ''' background thread, and GetNewAccount and LoadStep read them on the UI thread.
    ''' </summary>
    Public IsAutoAccount As Integer = -1
    Public AutoAccount_UID As String = ""
    Public AutoAccount_PWD As String = ""
    ''' <summary>
    ''' Starts a background check when none exists or the previous one has ended. If a check is
    ''' still running, the calling thread sleeps one second, which gives GetNewAccount its wait.
    ''' </summary>
    Private Sub RunAutoAccountCheckThread()
        If CheckThread Is Nothing Then
            CheckThread = New System.Threading.Thread(AddressOf CheckMBState)
            CheckThread.IsBackground = True
            ' As a background thread, it does not keep the process alive after the wizard's
            ' application exits.
            CheckThread.Start()
        ElseIf CheckThread.IsAlive Then
            System.Threading.Thread.Sleep(1000)
        Else
            CheckThread = New System.Threading.Thread(AddressOf CheckMBState)
            CheckThread.IsBackground = True
            CheckThread.Start()
        End If
    End Sub

    ''' <summary>
    ''' Maps the server's state to IsAutoAccount. States 0 and 5 leave it at -1, state 1 also stores
    ''' the returned id and password, and states 2 to 4 set it to 0. Any other state or an exception
    ''' leaves the value unchanged.
    ''' </summary>
    Private Sub CheckMBState()
        Try
            Dim ReturnData As obsaZaDLL.ServerAPI.SelfActivation_Return = SAPI.API_SelfActivation()
            Dim ReturnState As Integer = ReturnData.ReturnState

            Select Case ReturnState
                Case 0 '.UserState = "0"//帳號有設定
                    IsAutoAccount = -1
                Case 1 '.UserState = "1" '//帳號相符,回傳帳號密碼 "PASSWORD"
                    IsAutoAccount = 1
                    AutoAccount_UID = ReturnData.Userid
                    AutoAccount_PWD = ReturnData.UserPwd
                Case 2 '.UserState = "2"//絕對沒帳號
                    IsAutoAccount = 0
                Case 3 '.UserState = "3"//過期帳號
                    IsAutoAccount = 0
                Case 4 '.UserState = "4"//密碼不相同 
                    IsAutoAccount = 0
                Case 5 '.UserState = "5"//新產生一組帳號密碼 
                    IsAutoAccount = -1
            End Select
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The timer is stopped for the duration of the check so ticks cannot overlap. It is restarted
    ''' while PF has no id or password, or while the id is an auto account.
    ''' </summary>
    Private Sub LoginCheckTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles LoginCheckTimer.Tick
        LoginCheckTimer.Stop()
        If PF.USERID_Is_Null Or PF.userPassword_Is_Null Then
            LoginCheckTimer.Start()
            Exit Sub
        End If
        If PF.UserIdIsAutoAccount = True Then
            LoginCheckTimer.Start()
            Exit Sub
        End If

        ' Once PF holds real credentials, the final page is shown and the wizard is recorded as
        ' run; nowStep itself is not changed here.
        Load_Step2()
        PF.SetFunctionWizardHadRun(RegKey_Name, AP_Name, "")
        PF.IsAgreeService = True
    End Sub

    Private Sub LinkLabel_LoginLock_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel_LoginLock.LinkClicked
        Try
            ' The link data was set by ChangeLoginView. An address ending in "?v=" gets PF's
            ' encoded authentication string appended before it is opened through the shell.
            Dim ViewUrl As String = e.Link.LinkData

            If ViewUrl.EndsWith("?v=") Then
                ViewUrl = ViewUrl & PF.UrlEncodeWebAuthenString()
            End If
            System.Diagnostics.Process.Start(ViewUrl)
        Catch ex As Exception

        End Try
    End Sub
End Class

Imports obsaZaDLL

''' <summary>
''' The first-run wizard of Calendar: an introduction, then sign in or register. It sets the
''' first-run flag itself and ends with OK once the user is signed in.
''' </summary>
Public Class CalendarWizard
    Public PF As PublicFunction
    Public SAPI As ServerAPI
    

    Public nowStep As Integer = 0
    Private WithEvents LoginCheckTimer As Timer

    Private LoginFailState As String = ""

    Public Sub New()

        InitializeComponent()
        AddHandler Me.MouseDown, AddressOf Form2_MouseDown
        AddHandler PictureBox_Title.MouseDown, AddressOf PictureBox_Title_MouseDown
    End Sub
    Dim m_o As Point
    Private Sub CalendarWizard_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Me.Text = AP_Name
        Catch ex As Exception
        End Try
        Try
            LoadStep()
        Catch ex As Exception
        End Try
        Try
            ' Started at load so the auto-account result is ready by the time a new account is
            ' registered.
            RunAutoAccountCheckThread()
        Catch ex As Exception

        End Try
        Try
            ' Toggling TopMost brings the window to the front without keeping it above other
            ' windows.
            Me.TopMost = True
            Me.TopMost = False

        Catch ex As Exception
        End Try
        PF.ChangeFormLabelFontToSystemFort(Me)

    End Sub

    Private Sub PictureBox_Next_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox_Next.Click
        Try
            If NextClickHandle() Then
                nowStep += 1

                'Check UID==nothing and Conneciton available
                If nowStep = 1 Then
                    ' Connectivity is checked only when no user ID is stored. The step is rolled
                    ' back so the intro page stays current.
                    If PF.USERID.Length = 0 Then
                        If Not PF.IsConnectionToWWW() Then
                            MsgBox(PF.GetWording("Msg_neterror_checkconn", True), 0 + 0, PF.GetWording("BrivetixStorageNewName", True))
                            nowStep -= 1
                            Exit Sub
                        End If

                    End If
                End If

                LoadStep()


            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub PictureBox_Last_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox_Last.Click
        nowStep -= 1
        LoadStep()
    End Sub

    Private Function NextClickHandle() As Boolean
        Dim Result As Boolean = False

        If nowStep = 1 Then
            '===================================
            '        New Account
            '===================================
            If RadioButton_GetNewAccount.Checked Then
                Dim ErrorMsg As String = ""
                If TextBox_Username.Text.Length < 3 Then

                    ErrorMsg = IIf(ErrorMsg = "", "", ErrorMsg & vbCrLf) & PF.GetWording("FormSetAccountInfo_emailMsg", True)
                Else
                    If TextBox_Username.Text.Trim.IndexOf("@") > 1 Then
                        If Trim(TextBox_Username.Text.Trim.Split("@").GetValue(1)).IndexOf(".") > 0 Then
                            'OK
                        Else
                            ErrorMsg = IIf(ErrorMsg = "", "", ErrorMsg & vbCrLf) & PF.GetWording("FormSetAccountInfo_emailMsg", True)
                        End If
                    Else
                        ErrorMsg = IIf(ErrorMsg = "", "", ErrorMsg & vbCrLf) & PF.GetWording("FormSetAccountInfo_emailMsg", True)
                    End If
                End If

                If TextBox_Password.Text.Length < 8 Then
                    ErrorMsg = IIf(ErrorMsg = "", "", ErrorMsg & vbCrLf) & PF.GetWording("FormSetAccountInfo_Label_Help7", True)
                End If

                ' VB parses this as (Password = Confirm) = False, so the message is added when the
                ' two differ. In new-account mode TextBox_EmailConfirm holds the password
                ' confirmation: ChangeLoginView masks it and labels it as the confirm-password
                ' field.
                If TextBox_Password.Text.Trim = TextBox_EmailConfirm.Text.Trim = False Then
                    ErrorMsg = IIf(ErrorMsg = "", "", ErrorMsg & vbCrLf) & PF.GetWording("FormSetAccountInfo_pwdMsg", True)
                End If

                If ErrorMsg <> "" Then
                    MsgBox(ErrorMsg, 0 + 0, PF.GetWording("BrivetixStorageNewName", True))
                    Result = False
                Else
                    Result = GetNewAccount()
                End If
                '===================================
                '        Had Account
                '===================================
            ElseIf RadioButton_HadAccount.Checked Then
                If TextBox_Username.Text.Trim = "" Or TextBox_Password.Text.Trim = "" Then
                    MsgBox(PF.GetWording("FormLogin_Label_Loginfail", True), 0 + 0, AP_Name)
                Else
                    ' The security code is sent only while its box is shown. After a "504" reply
                    ' the box appears, and the next click sends the code the user typed.
                    If TextBox_OTP.Visible Then
                        LoginFailState = Login(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim, TextBox_OTP.Text)
                    Else
                        LoginFailState = Login(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim)
                    End If

                    ' Login returns the server code as text. "0" means success, "252" means the
                    ' email is not yet verified, "504" means a security code is required, "505"
                    ' means the account is locked by code failures, and "508" means a captcha is
                    ' required. An empty string means blank input or an exception.
                    If LoginFailState = "0" Then
                        Result = True

                    ElseIf LoginFailState = "252" Then
                        If PF.ShowReSendEmailDialog(TextBox_Username.Text.Trim, SAPI) Then
                            If TextBox_OTP.Visible Then
                                LoginFailState = Login(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim, TextBox_OTP.Text)
                            Else
                                LoginFailState = Login(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim)
                            End If
                            ' Keeps offering to resend the verification mail while the server
                            ' still answers "252". Only the user cancelling, or a different reply,
                            ' ends the loop.
                            While LoginFailState = "252"
                                If PF.ShowReSendEmailDialog(TextBox_Username.Text.Trim, SAPI) Then
                                    If TextBox_OTP.Visible Then
                                        LoginFailState = Login(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim, TextBox_OTP.Text)
                                    Else
                                        LoginFailState = Login(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim)
                                    End If
                                Else
                                    Exit While
                                End If
                            End While
                        End If
                        '-----------------
                        If LoginFailState = "0" Then
                            Result = True
                        Else
                            Result = False
                        End If
                    Else
                        ' Every failure except "252" ends up here. ChangeLoginView reads
                        ' LoginFailState to show the code box or the lock/captcha link.
                        ChangeLoginView()
                        Result = False

                    End If
                End If
            End If
        Else
            Result = True
        End If
        Return Result
    End Function
    Private Function GetNewAccount() As Boolean
        Dim Result As Boolean = False
        Dim waitCount As Integer = 0
        ' Runs at most 6 passes (waitCount 1..6). A pass that finds the check thread alive sleeps
        ' 1000 ms on the UI thread, so the form can freeze for about 6 seconds.
        While 1 = 1
            If IsAutoAccount = -1 Then
                RunAutoAccountCheckThread()
            ElseIf IsAutoAccount >= 0 Then
                Exit While
            End If
            waitCount += 1
            If waitCount > 5 Then
                Exit While
            End If
        End While

        ' -1 remains after Fail, NoDeadLine, an exception in CheckMBState, or a check that has not
        ' finished in time. Registration is then refused without a message.
        If IsAutoAccount = -1 Then
            Result = False
        Else

            If SAPI.NewRegister(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim, Me.Text) Then
                Dim CR As New CRijndael
                Dim data As String = PF.GetPC_ID

                ' The ID is stored as "Encrypt:" plus text encrypted twice: first without the PC
                ' ID, then with it. LoadStep peels the PC ID layer off first. Changing the order
                ' or the key on either side makes stored credentials unreadable, and a different
                ' PC ID gives different text.
                PF.USERID = "Encrypt:" & CR.StringEncrypt(CR.StringEncrypt(TextBox_Username.Text.Trim, ""), data)
                PF.userPassword = "Encrypt:" & CR.StringEncrypt(CR.StringEncrypt(TextBox_Password.Text.Trim, ""), data)
                CR = Nothing

                'Login
                LoginFailState = Login(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim)
                If LoginFailState = "0" Then

                ElseIf LoginFailState = "252" Then

                    If PF.ShowReSendEmailDialog(TextBox_Username.Text.Trim, SAPI) Then
                        LoginFailState = Login(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim)
                        While LoginFailState = "252"
                            If PF.ShowReSendEmailDialog(TextBox_Username.Text.Trim, SAPI) Then

                                LoginFailState = Login(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim)
                            Else
                                Exit While
                            End If
                        End While

                    End If
                End If

                If LoginFailState = "0" Then
                    Result = True
                Else
                    Result = False

                End If

            Else
                Result = False
            End If
        End If
        Return Result
    End Function

    Private Sub LoadStep()
        Try
            ' Stopped on every step change, so the intro page cannot be closed by the timer.
            ' Load_StepLogin starts it again.
            If LoginCheckTimer IsNot Nothing Then
                LoginCheckTimer.Stop()
            End If
        Catch ex As Exception
        End Try

        ' Steps: 0 or less shows the intro, 1 shows sign-in, and any higher step leaves. The "<=
        ' 0" keeps a negative step on the intro page.
        If nowStep <= 0 Then
            Load_Step1()
        ElseIf nowStep = 1 Then
            Dim CR As New CRijndael

            Dim USERID As String = ""
            Dim userPassword As String = ""
            Dim PC_ID As String = PF.GetPC_ID

            '==================================================================
            USERID = PF.USERID
            userPassword = PF.userPassword

            ' Split on ":" returns the whole string when there is no colon, so a value without the
            ' "Encrypt" prefix passes through unchanged.
            If USERID.Split(":").GetValue(0) = "Encrypt" Then
                USERID = CR.StringDecrypt(CR.StringDecrypt(USERID.Split(":").GetValue(1), PC_ID), "")
            End If

            If userPassword.Split(":").GetValue(0) = "Encrypt" Then
                userPassword = CR.StringDecrypt(CR.StringDecrypt(userPassword.Split(":").GetValue(1), PC_ID), "")
            End If

            ' Stored credentials close the wizard at once unless the ID starts with "@@". Such IDs
            ' are the auto-account form (see AutoAccount_UID) and do not count as a sign-in.
            If USERID.Length > 0 And userPassword.Length > 0 And Not USERID.StartsWith("@@") Then
                LeaveWizard()
            Else
                If AutoAccount_UID.StartsWith("@@") Then
                    USERID = AutoAccount_UID
                    userPassword = AutoAccount_PWD
                    IsAutoAccount = 1
                End If

                Load_StepLogin()
                CheckLoginForm()
            End If

        Else
            LeaveWizard()
        End If

    End Sub

    ''' <summary>
    ''' Setting DialogResult closes the form when it was shown with ShowDialog. The caller sees OK.
    ''' </summary>
    Private Sub LeaveWizard()
        PF.Backup_DBNeedReload = True

        PF.SetFunctionWizardHadRun(RegKey_Name, AP_Name, "")
        PF.IsAgreeService = True
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub
    '============================================================================
    'Step 1 - Introduce
    '============================================================================
    Private Sub Load_Step1()
        PictureBox_Close.Visible = True

        Me.BackgroundImage = My.Resources.guide_step1_bg

        Label_Title.Text = PF.GetWording(AP_Name & "_guide_step1_title", True)
        RichTextBox_Text.Text = PF.GetWording(AP_Name & "_guide_step1_text", True)


        RichTextBox_Text.Location = New System.Drawing.Point(45, 150)
        RichTextBox_Text.Visible = True

        Panel_Login.Location = New Point(45, 150)
        Panel_Login.Visible = False

        PictureBox_Last.Enabled = False
        PictureBox_Last.Image = My.Resources.arrow_l_disable

        PictureBox_Next.Enabled = True
        PictureBox_Next.Image = My.Resources.arrow_r

    End Sub
    '============================================================================
    'Step 2 - Login Screen
    '============================================================================

    Private Sub Load_StepLogin()
        PictureBox_Close.Visible = True

        Label_Title.Text = PF.GetWording("Guide_stepLogin_title", True)
        Label_Title.Visible = True
        RichTextBox_Text.Text = ""
        ' Hidden and parked at the bottom-right corner so it does not overlap the login panel.
        RichTextBox_Text.Location = New System.Drawing.Point(Me.Width - 1, Me.Height - 1)
        RichTextBox_Text.Visible = False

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

        PictureBox_Next.Enabled = True
        PictureBox_Next.Image = My.Resources.arrow_r

        CheckBox_TermsOfUse.Visible = False
        TextBox_ArgeeService.Visible = False

        If RadioButton_GetNewAccount.Checked Then
            CheckBox_TermsOfUse.Visible = True
            TextBox_ArgeeService.Visible = True
        End If

        Try
            ' The timer is created once and reused for every visit to the login step.
            If LoginCheckTimer Is Nothing Then
                LoginCheckTimer = New Timer
                LoginCheckTimer.Interval = PF.LoginCheckTimerInterval
                LoginCheckTimer.Enabled = True
            End If
            LoginCheckTimer.Start()
        Catch ex As Exception
        End Try
    End Sub
    Private Function Login(ByVal inUserId As String, ByVal inUserPwd As String, Optional ByVal OTP As String = "") As String
        Dim rReturn As String = ""
        Try
            Dim Result As Boolean = False
            ' Any current token is released before a new one is requested, so a failed attempt
            ' does not leave the earlier session connected.
            If SAPI.IsConnected Then
                SAPI.API_ReleaseToken()
            End If

            ' Blank input returns "" without calling the server. Callers treat "" as a failure
            ' other than "252".
            If inUserId.Trim = "" Or inUserPwd.Trim = "" Then
                Return rReturn
            Else
                Try
                    SAPI.NowUserID = inUserId
                    SAPI.NowUserPassword = inUserPwd
                Catch ex As Exception

                End Try
                PF.debugLog(2, My.Application.Info.AssemblyName & " Login UserID:" & SAPI.NowUserID)

                rReturn = SAPI.API_RequestToken_New(OTP, True)

                If rReturn.Trim = "0" Then
                    LoginFailState = ""
                    PF.LoginFlag = True
                Else

                    If My.Computer.Network.IsAvailable Then
                        If SAPI.RequestTokenServerError Then
                            PF.debugLog(1, My.Application.Info.AssemblyName & " Login Server Error.")
                            MsgBox(PF.GetWording("Msg_NotConnection", True), 0 + 0, AP_Name)
                        Else
                            If rReturn = "504" Then
                                PF.debugLog(1, My.Application.Info.AssemblyName & " Login OTP Need.")
                                If OTP.Trim <> "" Then
                                    MsgBox(PF.GetWording("otp.authfail", True), 0 + 0, AP_Name)
                                End If
                            ElseIf rReturn = "252" Then
                                PF.debugLog(1, My.Application.Info.AssemblyName & " Need Check Email.")
                            Else
                                PF.debugLog(1, My.Application.Info.AssemblyName & " Login UID/PWD Error.")
                                MsgBox(PF.GetWording("FormLogin_Label_Loginfail", True), 0 + 0, AP_Name)
                            End If
                        End If
                    End If
                End If


            End If
        Catch ex As Exception
            PF.debugLog(1, My.Application.Info.AssemblyName & " Login Err:" & ex.Message)
        End Try
        ' This runs even after a failed request, as long as the API still reports a connection.
        If SAPI.IsConnected Then
            PF.IsAgreeService = True
        End If
        Return rReturn
    End Function
    Private Sub CheckLoginForm()
        '=================================================
        '       "Is Had Account" Radio button change Color
        '=================================================
        If RadioButton_HadAccount.Checked Then
            Label_Username.ForeColor = Color.Black
            Label_Password.ForeColor = Color.Black
            Label_Email.ForeColor = Color.Black
            Label_EmailConfirm.ForeColor = Color.Black

            TextBox_Username.ForeColor = Color.Black
            TextBox_Password.ForeColor = Color.Black
        Else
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


            ' This colour check differs from NextClickHandle. It looks for a "." after the "@"
            ' that is not the last character, so "ab@cd." is shown red.
            If TextBox_Username.Text.Trim.IndexOf("@") > 1 Then
                Dim tmpLastIndexInt As Integer = TextBox_Username.Text.Trim.IndexOf(".", TextBox_Username.Text.Trim.IndexOf("@"))
                If tmpLastIndexInt > 0 And tmpLastIndexInt < TextBox_Username.Text.Trim.Length - 1 Then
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


            If TextBox_Password.Text.Trim = TextBox_EmailConfirm.Text.Trim And TextBox_EmailConfirm.Text.Trim.Length > 0 Then
                Label_EmailConfirm.ForeColor = Color.Black
            Else
                Label_EmailConfirm.ForeColor = Color.Red
            End If

        End If
        '=================================================
        '       "Can Next?" flag
        '=================================================
        Dim NextFlag As Boolean = False
        If RadioButton_HadAccount.Checked Then
            If TextBox_Username.Text.Trim = "" Or TextBox_Password.Text.Trim = "" Then
                NextFlag = False
            ElseIf TextBox_Username.Text.Trim.Length < 3 Then
                NextFlag = False
            ElseIf TextBox_Password.Text.Trim.Length < 1 Then
                NextFlag = False
            Else
                NextFlag = True
            End If
        
        Else
            If TextBox_Username.Text.Trim = "" Or TextBox_Password.Text.Trim = "" Or TextBox_EmailConfirm.Text.Trim = "" Then
                NextFlag = False
            ElseIf TextBox_Password.Text.Trim <> TextBox_EmailConfirm.Text.Trim Then
                NextFlag = False
            ElseIf TextBox_Username.Text.Trim.Length < 3 Then
                NextFlag = False
            ElseIf TextBox_Password.Text.Trim.Length < 8 Then
                NextFlag = False
            ElseIf TextBox_Username.Text.Trim.IndexOf("@") > 1 Then
                Dim tmpLastIndexInt As Integer = TextBox_Username.Text.Trim.IndexOf(".", TextBox_Username.Text.Trim.IndexOf("@"))
                If tmpLastIndexInt > 0 And tmpLastIndexInt < TextBox_Username.Text.Trim.Length - 1 Then
                    NextFlag = True
                Else
                    NextFlag = False
                End If
            Else
                NextFlag = False

            End If
        End If
        '=================================================
        '       "OTP" change Color
        '=================================================
        Try
            ' Assigning the trimmed text raises TextChanged, which calls back into this method.
            ' The recursion stops once the text has no surrounding spaces.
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
            PictureBox_Next.Enabled = NextFlag
        Else
            ' In new-account mode, Next depends only on the terms box and NextFlag is ignored.
            ' Field errors are reported when Next is clicked.
            PictureBox_Next.Enabled = CheckBox_TermsOfUse.Checked
        End If

        If PictureBox_Next.Enabled Then
            PictureBox_Next.Image = My.Resources.arrow_r
        Else
            PictureBox_Next.Image = My.Resources.arrow_r_disable
        End If

    End Sub
    Private Sub CheckBox_TermsOfUse_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBox_TermsOfUse.CheckedChanged
        CheckLoginForm()
    End Sub


    Private Sub TextBox_Username_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox_Username.KeyPress
        ' KeyPress fires before the text changes, so the view is checked again in TextChanged.
        ' Clearing LoginFailState here means that editing the user name drops the old OTP/lock
        ' state the next time ChangeLoginView runs.
        LoginFailState = ""
        CheckLoginForm()
    End Sub
    Private Sub TextBox_Password_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox_Password.KeyPress
        CheckLoginForm()
    End Sub
    Private Sub TextBox_PssswordConfirm_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox_EmailConfirm.KeyPress
        CheckLoginForm()
    End Sub
    Private Sub TextBox_Email_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox_Email.KeyPress
        CheckLoginForm()
    End Sub

    Private Sub TextBox_Username_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox_Username.TextChanged
        CheckLoginForm()
    End Sub
    Private Sub TextBox_Password_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox_Password.TextChanged
        CheckLoginForm()
    End Sub
    Private Sub TextBox_PssswordConfirm_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox_EmailConfirm.TextChanged
        CheckLoginForm()
    End Sub
    Private Sub TextBox_Email_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox_Email.TextChanged
        CheckLoginForm()
    End Sub

    ''' <summary>
    ''' Switching radio buttons raises CheckedChanged on both, so the view is rebuilt twice. The
    ''' result is the same either way.
    ''' </summary>
    Private Sub RadioButton_HadAccount_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles RadioButton_HadAccount.CheckedChanged
        ChangeLoginView()
        CheckLoginForm()
    End Sub
    Private Sub RadioButton_GetNewAccount_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles RadioButton_GetNewAccount.CheckedChanged
        ChangeLoginView()
        CheckLoginForm()
    End Sub

    Private Sub ChangeLoginView()

        Try


            If RadioButton_GetNewAccount.Checked Then
                'New account
                Label_Username.Text = PF.GetWording("Form_register_WebStorage_ID_email", True)
                Label_Username.Visible = True
                TextBox_Username.Visible = True
                Label_Password.Visible = True
                TextBox_Password.Visible = True
                '==================================================================================
                Label_EmailConfirm.Text = PF.GetWording("Form_register_confirm_password", True)
                Label_EmailConfirm.Visible = True
                TextBox_EmailConfirm.PasswordChar = "*"c
                TextBox_EmailConfirm.Visible = True
                Label_Email.Visible = False
                TextBox_Email.Visible = False
                '==================================================================================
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
                'Existing account
                Label_Username.Text = PF.GetWording("TabPage_AccountInfo_accountname", True)
                Label_Username.Visible = True
                TextBox_Username.Visible = True
                Label_Password.Visible = True
                TextBox_Password.Visible = True
                '==================================================================================

                Label_EmailConfirm.Visible = False
                TextBox_EmailConfirm.Visible = False
                ' Clears the confirmation so a password typed for a new account is not kept in a
                ' hidden field.
                TextBox_EmailConfirm.Text = ""
                Label_Email.Visible = False
                TextBox_Email.Visible = False
                TextBox_Email.Text = ""
                '==================================================================================
                CheckBox_TermsOfUse.Enabled = False
                CheckBox_TermsOfUse.Checked = True
                CheckBox_TermsOfUse.Visible = False
                TextBox_ArgeeService.Visible = False
                '==================================================================================
                If LoginFailState <> "" Then

                    ' The lock link and code box take the places of the email fields, which are
                    ' hidden in login mode.
                    LinkLabel_LoginLock.Top = Label_Email.Top
                    LinkLabel_LoginLock.Left = Label_Email.Left
                    LinkLabel_LoginLock.Width = 195
                    LinkLabel_LoginLock.Height = 80

                    Label_OTP.Left = Label_EmailConfirm.Left
                    Label_OTP.Top = Label_EmailConfirm.Top
                    TextBox_OTP.Left = TextBox_EmailConfirm.Left
                    TextBox_OTP.Top = TextBox_EmailConfirm.Top

                    If LoginFailState = "504" Then

                        TextBox_OTP.Text = ""
                        Label_OTP.Visible = True
                        TextBox_OTP.Visible = True
                        LinkLabel_LoginLock.Visible = False
                    ElseIf LoginFailState = "505" Then

                        ' Links are cleared first so repeated failures do not stack link ranges.
                        ' The added link covers the whole text.
                        LinkLabel_LoginLock.Links.Clear()
                        LinkLabel_LoginLock.Text = PF.GetWording("otp.lockedup", True) & vbCrLf & PF.GetWording("otp.unlock", True)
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
        Catch ex As Exception
        End Try
    End Sub

    Private Sub TextBox_OTP_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox_OTP.KeyPress
        CheckLoginForm()
    End Sub

    Private Sub TextBox_OTP_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox_OTP.TextChanged
        CheckLoginForm()
    End Sub
    Private Sub Form2_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' The offset from the cursor to the window's corner, kept while the window is dragged.
        m_o = New Point(Me.Location.X - MousePosition.X, Me.Location.Y - MousePosition.Y)
    End Sub
    Private Sub PictureBox_Title_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Form2_MouseDown(sender, e)
    End Sub
    Private Sub Form2_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        Try
            If e.Button = Windows.Forms.MouseButtons.Left Then
                Dim p As Point = MousePosition
                ' The new location is the cursor's screen position plus m_o.
                p.Offset(m_o.X, m_o.Y)
                Me.Location = p
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub PictureBox_Title_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_Title.MouseMove
        Try
            If e.Button = Windows.Forms.MouseButtons.Left Then
                Dim p As Point = MousePosition
                p.Offset(m_o.X, m_o.Y)
                Me.Location = p
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub PictureBox_Close_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox_Close.Click
        Dim FilePath As String = ""
        Dim SrcImage As System.Drawing.Image
        Dim PictureBoxObject As PictureBox = Nothing
        If System.IO.File.Exists(FilePath) Then
            SrcImage = System.Drawing.Image.FromFile(FilePath)
            PictureBox_Close.Image = SrcImage
        Else
            PictureBox_Close.Image = My.Resources.close_down
        End If

        ' Cancel tells the caller that no account was set up.
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
    Private Sub PictureBox_Close_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim FilePath As String = ""
        Dim SrcImage As System.Drawing.Image
        Dim PictureBoxObject As PictureBox = Nothing
        If System.IO.File.Exists(FilePath) Then
            SrcImage = System.Drawing.Image.FromFile(FilePath)
            PictureBox_Close.Image = SrcImage
        Else
            PictureBox_Close.Image = My.Resources.close
        End If

    End Sub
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
    '=================================================================================
    '   Check IsAutoAccount Thread
    '=================================================================================
    Public IsAutoAccount As Integer = -1
    Public AutoAccount_UID As String = ""
    Public AutoAccount_PWD As String = ""
    Private CheckThread As Threading.Thread = Nothing

    Private Sub RunAutoAccountCheckThread()
        If CheckThread Is Nothing Then
            CheckThread = New Threading.Thread(New Threading.ThreadStart(AddressOf Me.CheckMBState))
            ' A background thread does not keep the process alive after the wizard closes.
            CheckThread.IsBackground = True
            CheckThread.Start()
        Else
            ' A check already in progress is not duplicated. The caller waits one second and reads
            ' IsAutoAccount again.
            If CheckThread.IsAlive Then
                System.Threading.Thread.Sleep(1000)
            Else
                CheckThread = New Threading.Thread(New Threading.ThreadStart(AddressOf Me.CheckMBState))
                CheckThread.IsBackground = True
                CheckThread.Start()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs on a background thread and writes IsAutoAccount, AutoAccount_UID and AutoAccount_PWD
    ''' for the UI thread to read. 1 means auto-account credentials are present, 0 means no auto
    ''' account, and -1 means unknown or failed. An exception leaves the previous values in place.
    ''' </summary>
    Private Sub CheckMBState()
        Try
            Dim rst As ServerAPI.SelfActivation_Return = SAPI.API_SelfActivation()

            Select Case rst.ReturnState
                Case obsaZaDLL.ServerAPI.SelfActivation_Return.ReturnStateEnum.Fail '0
                    IsAutoAccount = -1
                Case obsaZaDLL.ServerAPI.SelfActivation_Return.ReturnStateEnum.OK '"1"
                    IsAutoAccount = 1
                    AutoAccount_UID = rst.Userid
                    AutoAccount_PWD = rst.UserPwd
                Case obsaZaDLL.ServerAPI.SelfActivation_Return.ReturnStateEnum.Offside '"2"
                    IsAutoAccount = 0
                Case obsaZaDLL.ServerAPI.SelfActivation_Return.ReturnStateEnum.NoReserve  '"3"
                    IsAutoAccount = 0
                Case obsaZaDLL.ServerAPI.SelfActivation_Return.ReturnStateEnum.NoLogin '"4"
                    IsAutoAccount = 0
                Case obsaZaDLL.ServerAPI.SelfActivation_Return.ReturnStateEnum.NoDeadLine '"5"
                    IsAutoAccount = -1
            End Select

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Stops itself while checking so ticks cannot pile up. The wizard closes as soon as PF holds
    ''' non-null credentials that are not an auto account, whichever way they were set.
    ''' </summary>
    Private Sub LoginCheckTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles LoginCheckTimer.Tick
        LoginCheckTimer.Stop()
        If PF.USERID_Is_Null Or PF.userPassword_Is_Null Then
            LoginCheckTimer.Start()
        ElseIf PF.UserIdIsAutoAccount Then
            LoginCheckTimer.Start()
        Else
            LeaveWizard()
        End If

    End Sub

    Private Sub LinkLabel_LoginLock_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel_LoginLock.LinkClicked
        Try
            Dim d As String = e.Link.LinkData
            ' A URL ending in "?v=" expects the value from PF.UrlEncodeWebAuthenString appended to
            ' it. Process.Start on a URL opens the default browser.
            If d.EndsWith("?v=") Then
                d = d & PF.UrlEncodeWebAuthenString
            End If
            System.Diagnostics.Process.Start(d)     'Open in your browser
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The login poll ends with the wizard, so no later tick can leave a closed wizard.
    ''' </summary>
    Private Sub CalendarWizard_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        If LoginCheckTimer IsNot Nothing Then
            LoginCheckTimer.Stop()
            LoginCheckTimer.Dispose()
            LoginCheckTimer = Nothing
        End If
    End Sub
End Class

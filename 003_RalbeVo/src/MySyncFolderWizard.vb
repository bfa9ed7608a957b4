' Runs a guided setup for a sync folder. The Next and Last buttons move nowStep, and LoadStep
' shows the matching panel. At step 4 the wizard either leaves at once, when the stored
' credentials decrypt to a non-"@@" account, or shows a login/registration panel. CheckLoginForm
' checks that panel on every keystroke. NextClickHandle then registers or logs in through SAPI and
' keeps offering the resend-email dialog while the server answers "252". A background thread fills
' IsAutoAccount from self-activation, and a timer polls PF's stored credentials. LeaveWizard
' starts the backup service, creates the folder and shortcut, and closes the dialog with OK.
Imports System.Drawing.Drawing2D


Public Class MySyncFolderWizard
    ''' <summary>
    ''' PF must be assigned before the form loads. The Load handler calls PF outside any Try, so an
    ''' unset PF throws there.
    ''' </summary>
    Public PF As obsaZaDLL.PublicFunction
    Public SAPI As obsaZaDLL.ServerAPI
    ''' <summary>
    ''' Current page. Zero or less shows the intro, 1 to 3 show info panels, 4 is the login step,
    ''' and anything above 4 makes LoadStep leave the wizard.
    ''' </summary>
    Public nowStep As Integer = 0
    Private WithEvents LoginCheckTimer As Timer
    ''' <summary>
    ''' Set to False when the user declines the resend-email dialog. Nothing in this class sets it
    ''' back to True.
    ''' </summary>
    Public ShowMySyncFolder As Boolean = True
    ''' <summary>
    ''' Filled by LeaveWizard with the folder path returned by createMySyncFolderSC. CopyHowToSync
    ''' then gives it a trailing backslash.
    ''' </summary>
    Private SyncPath As String = ""
    ''' <summary>
    ''' Last code returned by Login, as a string. It is cleared on success and on any key press in
    ''' the user name box. ChangeLoginView reads it to choose between the OTP box and the lock link.
    ''' </summary>
    Private LoginFailState As String = ""

    Public Sub New()
        InitializeComponent()
        ' Both the form body and the title picture record the drag offset on mouse down. The
        ' MouseMove handlers then use that offset to move the window.
        AddHandler Me.MouseDown, AddressOf Form2_MouseDown
        AddHandler PictureBox_Title.MouseDown, AddressOf PictureBox_Title_MouseDown
    End Sub

    ''' <summary>
    ''' Each step sits in its own Try, so a failure in one does not stop the later ones.
    ''' </summary>
    Private Sub GalviZoWizard_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Me.Text = AP_Name
        Catch ex As Exception

        End Try
        Try
            ' nowStep is 0 here, so the intro page is shown.
            LoadStep()
        Catch ex As Exception

        End Try
        Try
            ' Starts the self-activation query at load. GetNewAccount later waits for its result
            ' before it registers anyone.
            RunAutoAccountCheckThread()
        Catch ex As Exception

        End Try
        Try
            ' Setting TopMost on and then off brings the window to the front once, without keeping
            ' it above other windows.
            Me.TopMost = True
            Me.TopMost = False
        Catch ex As Exception

        End Try
        ' This call is outside any Try, so an exception here escapes the Load handler.
        PF.ChangeFormLabelFontToSystemFort(Me)
    End Sub

    Private Sub PictureBox_Next_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox_Next.Click
        Try
            ' NextClickHandle only does work at the login step. On every other step it returns
            ' True, and the wizard simply advances.
            If NextClickHandle() = True Then
                nowStep += 1
                ' After the increment, 4 means the user is entering the login step. The connection
                ' is tested only when no account is stored yet. Example: at step 3 with an empty
                ' PF.USERID and no connection, the user sees a message and nowStep drops back to
                ' 3.
                If nowStep = 4 Then
                    If PF.USERID.Length = 0 Then '之前未設定過帳號才需要檢查連線
                        If PF.IsConnectionToWWW() = False Then
                            MsgBox(PF.GetWording("Msg_neterror_checkconn", True), , PF.GetWording("BrivetixStorageNewName", True))
                            ' Undoes the increment, so the wizard stays on the current page.
                            nowStep -= 1
                            Exit Sub
                        End If
                    End If
                End If
                ' After a successful login at step 4, nowStep becomes 5 here, and LoadStep leaves
                ' the wizard.
                LoadStep()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub PictureBox_Last_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox_Last.Click
        ' The Last button is disabled on the intro page, so a normal click sequence never takes
        ' nowStep below 0. LoadStep also treats values of 0 or less as the intro.
        nowStep -= 1
        LoadStep()
    End Sub

    ''' <summary>
    ''' Returns True when the wizard may advance. At step 4 this needs a successful registration or
    ''' login; every other step always returns True.
    ''' </summary>
    Private Function NextClickHandle() As Boolean
        Dim rtn As Boolean = False
        If nowStep = 4 Then
            ' Registration path. All failed checks are collected into one message, joined by line
            ' breaks, and shown together.
            If RadioButton_GetNewAccount.Checked = True Then
                '申請新帳號
                Dim ErrMsg As String = ""
                ' A name under 3 characters fails before any "@" check runs.
                If TextBox_Username.Text.Length < 3 Then
                    ErrMsg = IIf(ErrMsg = "", "", ErrMsg & vbCrLf) & PF.GetWording("FormSetAccountInfo_emailMsg", True)
                Else
                    '[申請1.1]E-mail 欄位，進行email驗證
                    If TextBox_Username.Text.Trim.IndexOf("@") <= 1 Then
                        ErrMsg = IIf(ErrMsg = "", "", ErrMsg & vbCrLf) & PF.GetWording("FormSetAccountInfo_emailMsg", True)
                    ElseIf Trim(TextBox_Username.Text.Trim.Split("@").GetValue(1)).IndexOf(".") <= 0 Then
                        ErrMsg = IIf(ErrMsg = "", "", ErrMsg & vbCrLf) & PF.GetWording("FormSetAccountInfo_emailMsg", True)
                    End If
                End If
                '[申請3.1]Password欄位不得少於8碼
                If TextBox_Password.Text.Length < 8 Then
                    ' The length counts the untrimmed text, so spaces count toward the 8
                    ' characters.
                    ErrMsg = IIf(ErrMsg = "", "", ErrMsg & vbCrLf) & PF.GetWording("FormSetAccountInfo_Label_Help7", True)
                End If
                '[申請3.3]Password & 確認密碼怖相同，則密碼警示
                If TextBox_Password.Text.Trim <> TextBox_EmailConfirm.Text.Trim Then
                    ' TextBox_EmailConfirm holds the confirm-password entry here, because
                    ' ChangeLoginView relabels and masks it in registration mode.
                    ErrMsg = IIf(ErrMsg = "", "", ErrMsg & vbCrLf) & PF.GetWording("FormSetAccountInfo_pwdMsg", True)
                End If

                If ErrMsg <> "" Then
                    MsgBox(ErrMsg, , PF.GetWording("BrivetixStorageNewName", True))
                    rtn = False
                Else
                    ' Registration runs only when every check passed.
                    rtn = GetNewAccount()
                End If
            ElseIf RadioButton_HadAccount.Checked = True Then
                '測試登入是否成功
                If TextBox_Username.Text.Trim = "" Or TextBox_Password.Text.Trim = "" Then
                    ' Existing-account path with a blank field. Exit Function returns the default
                    ' False, so the wizard stays on this page.
                    MsgBox(PF.GetWording("FormLogin_Label_Loginfail", True), MsgBoxStyle.OkOnly, AP_Name)
                    Exit Function
                Else
                    ' The OTP box is visible only after ChangeLoginView handled a "504" result. In
                    ' that case the typed code is sent with the login.
                    If TextBox_OTP.Visible = True Then
                        LoginFailState = Login(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim, TextBox_OTP.Text)
                    Else
                        LoginFailState = Login(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim)
                    End If
                    If LoginFailState = "0" Then
                        rtn = True
                    ElseIf LoginFailState = "252" Then
                        ' For "252" the user is asked to resend the confirmation mail. Each
                        ' accepted dialog retries the login, and the loop repeats while the server
                        ' still answers "252". Declining at any point sets ShowMySyncFolder to
                        ' False and stops retrying.
                        If PF.ShowReSendEmailDialog(TextBox_Username.Text.Trim, SAPI) = True Then
                            If TextBox_OTP.Visible = True Then
                                LoginFailState = Login(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim, TextBox_OTP.Text)
                            Else
                                LoginFailState = Login(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim)
                            End If
                            Do While LoginFailState = "252"
                                If PF.ShowReSendEmailDialog(TextBox_Username.Text.Trim, SAPI) = True Then
                                    If TextBox_OTP.Visible = True Then
                                        LoginFailState = Login(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim, TextBox_OTP.Text)
                                    Else
                                        LoginFailState = Login(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim)
                                    End If
                                Else
                                    ShowMySyncFolder = False
                                    Exit Do
                                End If
                            Loop
                        Else
                            ShowMySyncFolder = False
                        End If
                        ' The result after the retry loop decides the outcome. Only "0" lets the
                        ' wizard advance.
                        If LoginFailState = "0" Then
                            rtn = True
                        Else
                            rtn = False
                        End If
                    Else
                        ' Any other failure refreshes the view, so ChangeLoginView can reveal the
                        ' OTP box or the lock link that matches LoginFailState.
                        ChangeLoginView()
                        rtn = False
                    End If
                End If
            End If

        Else
            rtn = True
        End If
        Return rtn
    End Function

    ''' <summary>
    ''' Self-activation result. -1 means not checked yet, or the check gave no usable answer; 0
    ''' means no auto account; 1 means an auto account is available. CheckMBState writes it from its
    ''' thread, and LoadStep may also set it to 1.
    ''' </summary>
    Public IsAutoAccount As Integer = -1

    ''' <summary>
    ''' Filled only when self-activation returns auto-activation credentials. LoadStep recognises
    ''' them by their "@@" prefix.
    ''' </summary>
    Public AutoAccount_UID As String = ""
    Public AutoAccount_PWD As String = ""

    ''' <summary>
    ''' Registers the typed e-mail and password, stores them encrypted in PF, and logs in with them.
    ''' It returns True only when the login ends with "0".
    ''' </summary>
    Private Function GetNewAccount() As Boolean
        Dim i As Integer = 0
        '先確定backupModule有跑完檢查
        Do
            If IsAutoAccount = -1 Then
                RunAutoAccountCheckThread()
            ElseIf IsAutoAccount >= 0 Then
                Exit Do
            End If
            i += 1
            If i > 5 Then
                Exit Do
            End If
        Loop
        ' If the state is still unknown after the wait, registration is skipped and False is
        ' returned without a message.
        If IsAutoAccount = -1 Then
            '於未完成檢查時，必須要放棄建立帳號
            Return False
        Else
            ' The form title is passed along with the trimmed e-mail and password.
            If SAPI.NewRegister(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim, Me.Text) = True Then
                Dim _CryptPF As New obsaZaDLL.CRijndael
                Dim tmp As String = PF.GetPC_ID()
                ' The stored form is "Encrypt:" followed by a double encryption: first with an
                ' empty key, then with the machine ID from GetPC_ID. LoadStep and
                ' createMySyncFolderSC undo the two passes in the reverse order. These PF values
                ' are set before the login attempt, so they stay set even if that login fails.
                PF.USERID = "Encrypt:" & _CryptPF.StringEncrypt(_CryptPF.StringEncrypt(TextBox_Username.Text.Trim, ""), tmp)
                PF.userPassword = "Encrypt:" & _CryptPF.StringEncrypt(_CryptPF.StringEncrypt(TextBox_Password.Text.Trim, ""), tmp)
                _CryptPF = Nothing
                ' Logs in with the plain values just registered, not the stored encrypted ones.
                LoginFailState = Login(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim)
                If LoginFailState = "0" Then
                    Return True
                ElseIf LoginFailState = "252" Then
                    ' Same resend-email loop as in NextClickHandle, but without an OTP.
                    If PF.ShowReSendEmailDialog(TextBox_Username.Text.Trim, SAPI) = True Then
                        LoginFailState = Login(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim)
                        Do While LoginFailState = "252"
                            If PF.ShowReSendEmailDialog(TextBox_Username.Text.Trim, SAPI) = True Then
                                LoginFailState = Login(TextBox_Username.Text.Trim, TextBox_Password.Text.Trim)
                            Else
                                ShowMySyncFolder = False
                                Exit Do
                            End If
                        Loop
                    Else
                        ShowMySyncFolder = False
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

        End If


    End Function

    ''' <summary>
    ''' Copies every value and subkey under HKCU\RegA into HKCU\RegB, recursing into each subkey.
    ''' CreateSubKey creates either key if it is missing, so a missing source yields an empty target
    ''' key.
    ''' </summary>
    Private Sub CopyRegKeyAToB(ByVal RegA As String, ByVal RegB As String)
        Dim i As Integer
        Dim CopyKey_Value_Name() As String
        Dim CopyKey_Subkey() As String


        Dim RegBuf_A As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(RegA, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Dim RegBuf_B As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(RegB, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)

        'Regbuf_a 的值 copy 到 regbuf_b
        CopyKey_Value_Name = RegBuf_A.GetValueNames '讀取 keyvalue

        For i = 0 To CopyKey_Value_Name.Length - 1
            ' GetValue returns expandable strings already expanded, and SetValue picks the value
            ' kind from the .NET type. The copy therefore stores such values as plain strings.
            RegBuf_B.SetValue(CopyKey_Value_Name(i), RegBuf_A.GetValue(CopyKey_Value_Name(i)))
        Next
        RegBuf_B = Nothing
        CopyKey_Subkey = RegBuf_A.GetSubKeyNames

        RegBuf_A = Nothing

        For i = 0 To CopyKey_Subkey.Length - 1
            ' Builds each child path with exactly one backslash, whether or not the parent path
            ' already ends with one. The recursion goes as deep as the source subtree.
            CopyRegKeyAToB(IIf(RegA.EndsWith("\"), RegA & CopyKey_Subkey(i), RegA & "\" & CopyKey_Subkey(i)), IIf(RegB.EndsWith("\"), RegB & CopyKey_Subkey(i), RegB & "\" & CopyKey_Subkey(i)))
        Next i

    End Sub

    ''' <summary>
    ''' Next is enabled only while CheckBox_CreateShortcut is checked. The arrow image is switched
    ''' to match.
    ''' </summary>
    Private Sub CheckBackSetup()
        Dim goNext As Boolean = False

        Try

            If CheckBox_CreateShortcut.Checked = True Then
                goNext = True
            End If

        Catch ex As Exception

        End Try

        PictureBox_Next.Enabled = goNext

        If PictureBox_Next.Enabled = True Then
            PictureBox_Next.Image = My.Resources.arrow_r
        Else
            PictureBox_Next.Image = My.Resources.arrow_r_disable
        End If

    End Sub

    ''' <summary>
    ''' Re-evaluates the Next button whenever the path text changes.
    ''' </summary>
    Private Sub TextBox_UserSelect_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox_UserSelect.TextChanged
        CheckBackSetup()
    End Sub

    Private Sub Button_UserSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_UserSelect.Click
        Dim tmppath As String = ""
        ' If the dialog is cancelled, tmppath stays "", and the sync-folder check below runs on an
        ' empty path.
        If FolderBrowserDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            tmppath = FolderBrowserDialog1.SelectedPath

        End If

        ' A folder that PF reports as already synced is refused with a message.
        If PF.CheckFolderIsSync(tmppath) = True Then
            MsgBox(PF.GetWording("Msg_SyncItemCanNotBackup", True), MsgBoxStyle.OkOnly, AP_Name)
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Shows the page for nowStep. The login step either leaves at once when usable stored
    ''' credentials exist, or shows the login panel.
    ''' </summary>
    Private Sub LoadStep()
        Try
            ' The poll timer is stopped on every page change. Only Load_StepLogin starts it again,
            ' so it runs only while the login panel is shown.
            If LoginCheckTimer IsNot Nothing Then
                LoginCheckTimer.Stop()
            End If
        Catch ex As Exception

        End Try
        If nowStep <= 0 Then
            Load_Step1()
        ElseIf nowStep = 1 Then
            Load_Step3()
        ElseIf nowStep = 2 Then
            Load_Step4()
        ElseIf nowStep = 3 Then
            Load_Step5()
        ElseIf nowStep = 4 Then
            ' Reads the stored credentials back. Values marked "Encrypt:" are decrypted, first
            ' with the machine ID and then with the empty key, the reverse of GetNewAccount.
            Dim Settings As New obsaZaDLL.CRijndael
            Dim Wizard_UserName As String = ""
            Dim Wizard_UserPwd As String = ""
            Dim salt As String = PF.GetPC_ID()

            Wizard_UserName = PF.USERID
            ' An empty stored value splits into a single "" element, which is not "Encrypt", so it
            ' is left as it is.
            If Wizard_UserName.Split(":").GetValue(0) = "Encrypt" Then
                Wizard_UserName = Settings.StringDecrypt(Settings.StringDecrypt(Wizard_UserName.Split(":").GetValue(1), salt), "")
            End If

            Wizard_UserPwd = PF.userPassword
            If Wizard_UserPwd.Split(":").GetValue(0) = "Encrypt" Then
                Wizard_UserPwd = Settings.StringDecrypt(Settings.StringDecrypt(Wizard_UserPwd.Split(":").GetValue(1), salt), "")
            End If

            ' A non-empty pair whose name does not start with "@@" counts as a real account, and
            ' the wizard is skipped. "And" evaluates all three tests.
            If Wizard_UserName.Length > 0 And Wizard_UserPwd.Length > 0 And Wizard_UserName.StartsWith("@@") = False Then

                LeaveWizard()
            Else
                '查看是否為自動帳號:
                If AutoAccount_UID.StartsWith("@@") Then
                    Wizard_UserName = AutoAccount_UID
                    Wizard_UserPwd = AutoAccount_PWD

                    Me.IsAutoAccount = 1
                End If
                Load_StepLogin()
                ' Sets label colours and the Next state for whichever radio button is already
                ' checked.
                CheckLoginForm()
            End If

        Else
            ' Any step beyond 4 ends the wizard.
            LeaveWizard()
        End If
    End Sub

    ''' <summary>
    ''' Finishes setup. The steps run in order: the backup service is started, the wizard is marked
    ''' as run, and the sync folder is created before the guide page is copied into it.
    ''' </summary>
    Private Sub LeaveWizard()
        'Run Service
        PF.RunBackupService(True)
        PF.Backup_DBNeedReload = True
        PF.SetFunctionWizardHadRun(RegKey_Name, AP_Name, "")
        SyncPath = createMySyncFolderSC()
        CopyHowToSync()
        PF.IsAgreeService = True
        PF.CreateMySyncFolderShortcut = True

        ' Setting DialogResult on a modal form closes it, and the caller receives OK.
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub CopyHowToSync()
        Try
            ' If folder creation failed, SyncPath is "" and becomes "\", a path relative to the
            ' current drive's root.
            If Not SyncPath.EndsWith("\") Then
                SyncPath += "\"
            End If
        Catch ex As Exception

        End Try
        Try
            ' File.Copy does not overwrite, so an existing guide page makes it throw. The
            ' exception is swallowed, and the old copy is kept.
            System.IO.File.Copy(PF.WorkFolder & "How to Sync files.html", SyncPath & "How to Sync files.html")
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Returns the per-user sync folder path and creates a desktop shortcut to it. It returns ""
    ''' only if an exception occurs before the path is built.
    ''' </summary>
    Private Function createMySyncFolderSC() As String
        Dim result As String = ""
        Try
            Dim _Path As String = ""
            Dim CurrentUserID As String = ""
            CurrentUserID = PF.USERID
            If CurrentUserID <> "" Then
                If CurrentUserID.Split(":").GetValue(0) = "Encrypt" Then
                    Dim _CRijndael As New obsaZaDLL.CRijndael
                    Try
                        ' If decryption throws, CurrentUserID keeps its "Encrypt:" text, and that
                        ' text goes into the path.
                        CurrentUserID = _CRijndael.StringDecrypt(_CRijndael.StringDecrypt(CurrentUserID.Split(":").GetValue(1), PF.GetPC_ID), "")
                    Catch ex As Exception
                    End Try
                    _CRijndael = Nothing
                End If
            End If
            ' The path is the system default disk, then a fixed folder, then the user ID, then
            ' MySyncFolder.
            _Path = IO.Path.GetFullPath(PF.GetSystemDefaultDisk() & "BRIVERIA WebStorage\" & CurrentUserID & "\MySyncFolder\")

            ' A blank user ID skips creating the folder. The path is still returned and the
            ' shortcut is still created.
            If CurrentUserID.Trim = "" Then

            Else
                System.IO.Directory.CreateDirectory(_Path)
            End If
            result = _Path
            ' The shortcut goes on the desktop, with the folder's parent as its working folder and
            ' an icon from the work folder.
            PF.CreateShortCut("MySyncFolder", System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _Path, PF.GetParentPathFromPath(_Path), PF.WorkFolder & "ICON\SyncFolderBlue.ico", 0)
        Catch ex As Exception

        End Try
        Return result
    End Function


    ''' <summary>
    ''' Intro page. The text box is shown, the other panels are hidden, and Last is disabled because
    ''' there is nothing before this page.
    ''' </summary>
    Private Sub Load_Step1()
        PictureBox_Close.Visible = True
        Me.BackgroundImage = My.Resources.guide_step1_bg

        Label_Title.Text = PF.GetWording("MySync_guide_step1_title", True)

        RichTextBox_Text.Text = PF.GetWording("MySync_guide_step1_text", True)

        RichTextBox_Text.Location = New Point(45, 150)
        RichTextBox_Text.Visible = True

        RichTextBox_Text.Visible = True

        Panel_Step2.Location = New Point(50, 155)
        Panel_Step2.Visible = False

        Panel_Login.Location = New Point(45, 150)
        Panel_Login.Visible = False

        PictureBox_Last.Enabled = False
        PictureBox_Last.Image = My.Resources.arrow_l_disable

        PictureBox_Next.Enabled = True
        PictureBox_Next.Image = My.Resources.arrow_r

        Panel_Step3.Visible = False
        Panel_Step4.Visible = False
        Panel_Step5.Visible = False
        Panel_Login.Visible = False
    End Sub
    ''' <summary>
    ''' Moves the text box to the form's bottom-right corner and hides it. Next stays disabled until
    ''' CheckBackSetup sees the checkbox checked.
    ''' </summary>
    Private Sub Load_Step2()
        PictureBox_Close.Visible = True
        Me.BackgroundImage = My.Resources.guide_step2_bg

        Label_Title.Text = PF.GetWording("Backup_guide_step2_title", True)
        Label_Title.Visible = True
        RichTextBox_Text.Text = ""
        RichTextBox_Text.Location = New Point(Me.Width - 1, Me.Height - 1)
        RichTextBox_Text.Visible = False

        Panel_Step2.Location = New Point(50, 155)
        Label_Step2_Des1.Text = PF.GetWording("Backup_guide_step2_text1", True)
        Label_Step2_Des2.Text = PF.GetWording("Backup_guide_step2_text2", True)
        ' The checkbox caption is the name of the desktop folder.
        CheckBox_CreateShortcut.Text = PF.GetNameFromPath(System.Environment.GetFolderPath(Environment.SpecialFolder.Desktop))
        Panel_Step2.Visible = True

        Panel_Login.Location = New Point(45, 150)
        Panel_Login.Visible = False

        PictureBox_Last.Enabled = True
        PictureBox_Last.Image = My.Resources.arrow_l
        PictureBox_Next.Enabled = False
        PictureBox_Next.Image = My.Resources.arrow_r_disable

        Panel_Step3.Visible = False
        Panel_Step4.Visible = False
        Panel_Step5.Visible = False
        Panel_Login.Visible = False
    End Sub

    ''' <summary>
    ''' Info page for step 1. Japanese settings swap in a localized picture.
    ''' </summary>
    Private Sub Load_Step3()
        PictureBox_Close.Visible = True
        Me.BackgroundImage = My.Resources.guide_step3_bg
        RichTextBox_Text.Location = New Point(Me.Width - 1, Me.Height - 1)
        Label_Title.Text = PF.GetWording("MySync_guide_step3_title", True)
        Label_Title.Visible = True
        Panel_Step2.Visible = False
        Label_Title.Text = PF.GetWording("MySync_guide_step3_title", True)
        Label_Step3_Info.Text = PF.GetWording("MySync_guide_step3_info1", True)
        Label_Step3_info2.Text = PF.GetWording("MySync_guide_step3_info2", True)
        Label_Step3_info3.Text = PF.GetWording("MySync_guide_step3_info3", True)
        Panel_Step3.Location = New Point(45, 140)
        If PF.GetLanguageSet = "ja-jp" Then
            Me.PictureBox3.Image = My.Resources.mySync_step3_info1_jp
        End If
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
    ''' Info page for step 2. It reuses the step 3 background and shows a localized photo under
    ''' Japanese settings.
    ''' </summary>
    Private Sub Load_Step4()
        PictureBox_Close.Visible = True
        Me.BackgroundImage = My.Resources.guide_step3_bg
        RichTextBox_Text.Location = New Point(Me.Width - 1, Me.Height - 1)
        Label_Title.Text = PF.GetWording("MySync_guide_step4_title", True)
        Label_Title.Visible = True
        Panel_Step2.Visible = False
        Panel_Step3.Visible = False
        Panel_Step4.Location = New Point(46, 132)

        Label_Step4_Info.Text = PF.GetWording("MySync_guide_step4_text", True)
        If PF.GetLanguageSet = "ja-jp" Then
            Me.PictureBox2.Image = My.Resources.mySync_step4_photo_jp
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
    ''' Info page for step 3. It is the last page before the login step.
    ''' </summary>
    Private Sub Load_Step5()
        PictureBox_Close.Visible = True
        Me.BackgroundImage = My.Resources.guide_step3_bg
        RichTextBox_Text.Location = New Point(Me.Width - 1, Me.Height - 1)

        Label_Title.Text = PF.GetWording("MySync_guide_step5_title", True)

        Label_Title.Visible = True

        Panel_Step2.Visible = False
        Panel_Step3.Visible = False
        Panel_Step4.Visible = False
        Panel_Step5.Location = New Point(46, 132)

        Label_Step5_Info.Text = PF.GetWording("MySync_guide_step5_text", True)

        Panel_Step5.Visible = True
        PictureBox_Last.Enabled = True
        PictureBox_Last.Image = My.Resources.arrow_l
        PictureBox_Next.Enabled = True
        PictureBox_Next.Image = My.Resources.arrow_r
        Panel_Login.Visible = False
    End Sub

    ''' <summary>
    ''' Shows the login panel with localized captions and starts the credential poll.
    ''' </summary>
    Private Sub Load_StepLogin()
        PictureBox_Close.Visible = True
        Label_Title.Text = PF.GetWording("Guide_stepLogin_title", True)
        Label_Title.Visible = True
        RichTextBox_Text.Text = ""
        RichTextBox_Text.Location = New Point(Me.Width - 1, Me.Height - 1)
        RichTextBox_Text.Visible = False
        Panel_Step2.Location = New Point(50, 155)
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
        ' Overwrites the caption set on the line above, so the account-name wording is what shows.
        ' ChangeLoginView may replace it again.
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
        ' The terms controls are hidden by default and shown only while registration is selected.
        CheckBox_TermsOfUse.Visible = False
        TextBox_ArgeeService.Visible = False

        If RadioButton_GetNewAccount.Checked = True Then
            CheckBox_TermsOfUse.Visible = True
            TextBox_ArgeeService.Visible = True
        End If
        Try
            ' The timer is created once, with PF's interval. Later visits only restart it after
            ' LoadStep stopped it.
            If LoginCheckTimer Is Nothing Then
                LoginCheckTimer = New Timer
                LoginCheckTimer.Interval = PF.LoginCheckTimerInterval
                LoginCheckTimer.Enabled = True
            End If
            LoginCheckTimer.Start()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Returns the server's result code as a string: "0" on success, "" when a field is blank or an
    ''' exception occurs. LoginFailState is cleared only on success; callers store the returned code
    ''' themselves.
    ''' </summary>
    Private Function Login(ByVal inUserId As String, ByVal inUserPwd As String, Optional ByVal OTP As String = "") As String
        Dim rtn As String = ""
        Try
            Dim bReturn As Boolean = False
            ' Any existing token is released before a new one is requested.
            If SAPI.IsConnected Then
                SAPI.API_ReleaseToken()
            End If

            ' "Or" evaluates both sides. Blank input returns "" without contacting the server.
            If inUserId.Trim() = "" Or inUserPwd.Trim() = "" Then
                Return rtn
            Else
                Try
                    SAPI.NowUserID = inUserId
                    SAPI.NowUserPassword = inUserPwd
                Catch ex As Exception

                End Try

                PF.debugLog(PF.debugType.runProcess, My.Application.Info.AssemblyName & " Login UserID:" & SAPI.NowUserID)
                rtn = SAPI.API_RequestToken_New(OTP, True)
                If rtn.Trim() = "0" Then
                    LoginFailState = ""
                    ' LoginFlag is set only on a "0" result.
                    PF.LoginFlag = True
                Else

                    ' When no network is available, no message is shown, but the code is still
                    ' returned.
                    If My.Computer.Network.IsAvailable Then
                        If SAPI.RequestTokenServerError = True Then
                            PF.debugLog(PF.debugType.Err, My.Application.Info.AssemblyName & " Login Server Error.")

                            MsgBox(PF.GetWording("Msg_NotConnection", True), MsgBoxStyle.OkOnly, AP_Name)
                        Else

                            If rtn = "504" Then
                                PF.debugLog(PF.debugType.Err, My.Application.Info.AssemblyName & " Login OTP Need.")
                                ' A first "504" without a code is silent, so ChangeLoginView can
                                ' simply reveal the OTP box. A message appears only when a code
                                ' was typed and rejected.
                                If OTP.Trim() <> "" Then
                                    MsgBox(PF.GetWording("otp.authfail", True), MsgBoxStyle.OkOnly, AP_Name)
                                End If

                            ElseIf rtn = "252" Then
                                PF.debugLog(PF.debugType.Err, My.Application.Info.AssemblyName & " Need Check Email.")


                            Else
                                ' Every other code, including "505" and "508", gets the generic
                                ' failure message before ChangeLoginView shows the lock link.
                                PF.debugLog(PF.debugType.Err, My.Application.Info.AssemblyName & " Login UID/PWD Error.")

                                MsgBox(PF.GetWording("FormLogin_Label_Loginfail", True), MsgBoxStyle.OkOnly, AP_Name)
                            End If
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            PF.debugLog(PF.debugType.Err, My.Application.Info.AssemblyName & " Login Err:" & ex.Message)
        End Try
        ' Runs after success or failure. Any attempt that leaves SAPI connected marks the service
        ' as agreed.
        If SAPI.IsConnected Then
            PF.IsAgreeService = True
        End If
        Return rtn
    End Function


    ''' <summary>
    ''' Colours invalid fields red and decides whether Next is enabled. It runs on every key press
    ''' and text change in the login panel.
    ''' </summary>
    Private Sub CheckLoginForm()
        If RadioButton_HadAccount.Checked = True Then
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

            If TextBox_Username.Text.Trim.IndexOf("@") > 1 Then
                Dim tmp As Integer = TextBox_Username.Text.Trim.IndexOf(".", TextBox_Username.Text.Trim.IndexOf("@"))

                If tmp > 0 And tmp < TextBox_Username.Text.Trim.Length - 1 Then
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

            ' The confirmation must match the password and must not be blank.
            If TextBox_Password.Text.Trim = TextBox_EmailConfirm.Text.Trim And TextBox_EmailConfirm.Text.Trim.Length > 0 Then
                Label_EmailConfirm.ForeColor = Color.Black
            Else
                Label_EmailConfirm.ForeColor = Color.Red
            End If
        End If
        Dim RtnOK As Boolean = False
        If RadioButton_HadAccount.Checked = True Then
            ' An existing account needs a user name of at least 3 trimmed characters and a
            ' non-blank password. The password has no other length rule.
            If TextBox_Username.Text.Trim = "" Or TextBox_Password.Text.Trim = "" Then
            ElseIf TextBox_Username.Text.Trim.Length < 3 Then
            ElseIf TextBox_Password.Text.Trim.Length < 1 Then
            Else
                RtnOK = True
            End If
        Else
            ' Registration needs all three fields, matching passwords, a name of at least 3 and a
            ' password of at least 8 trimmed characters, and the same "@" and "." test as above.
            If TextBox_Username.Text.Trim = "" Or TextBox_Password.Text.Trim = "" Or TextBox_EmailConfirm.Text.Trim = "" Then
            ElseIf TextBox_Password.Text.Trim <> TextBox_EmailConfirm.Text.Trim Then
            ElseIf TextBox_Username.Text.Trim.Length < 3 Then
            ElseIf TextBox_Password.Text.Trim.Length < 8 Then
            Else

                If TextBox_Username.Text.Trim.IndexOf("@") > 1 Then
                    Dim tmp As Integer = TextBox_Username.Text.Trim.IndexOf(".", TextBox_Username.Text.Trim.IndexOf("@"))

                    If tmp > 0 And tmp < TextBox_Username.Text.Trim.Length - 1 Then
                        RtnOK = True
                    Else
                        RtnOK = False
                    End If
                Else
                    RtnOK = False
                End If
            End If

        End If

        Try
            ' Trimming inside a TextChanged path raises TextChanged again only when the text
            ' really changes. The second pass finds nothing left to trim.
            TextBox_OTP.Text = TextBox_OTP.Text.Trim()
            ' The 8-character rule only colours the OTP field. It does not affect the Next button.
            If TextBox_OTP.Text.Length >= 8 Then
                Label_OTP.ForeColor = Color.Black
                TextBox_OTP.ForeColor = Color.Black
            Else
                Label_OTP.ForeColor = Color.Red
                TextBox_OTP.ForeColor = Color.Red
            End If
        Catch ex As Exception

        End Try



        ' For registration, Next depends only on the terms checkbox. The field rules are enforced
        ' later by NextClickHandle.
        If RadioButton_HadAccount.Checked Then
            PictureBox_Next.Enabled = RtnOK
        Else
            PictureBox_Next.Enabled = CheckBox_TermsOfUse.Checked
        End If

        If PictureBox_Next.Enabled = True Then
            PictureBox_Next.Image = My.Resources.arrow_r
        Else
            PictureBox_Next.Image = My.Resources.arrow_r_disable
        End If
    End Sub

    Private Sub CheckBox_TermsOfUse_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBox_TermsOfUse.CheckedChanged
        CheckLoginForm()
    End Sub

    Private Sub TextBox_Username_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox_Username.KeyPress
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

    Private Sub RadioButton_HadAccount_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton_HadAccount.CheckedChanged
        ChangeLoginView()

        CheckLoginForm()
    End Sub

    Private Sub RadioButton_GetNewAccount_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton_GetNewAccount.CheckedChanged
        ChangeLoginView()

        CheckLoginForm()
    End Sub

    ''' <summary>
    ''' Switches the panel between registration and existing-account layouts. In existing-account
    ''' mode it also shows the control that matches the last failure code.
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
                ' In registration mode, the confirm box is used for the repeated password, so it
                ' is masked.
                TextBox_EmailConfirm.PasswordChar = "*"

                TextBox_EmailConfirm.Visible = True

                Label_Email.Visible = False
                TextBox_Email.Visible = False
                CheckBox_TermsOfUse.Enabled = True
                ' Switching to registration unchecks the terms, so Next stays disabled until they
                ' are accepted.
                CheckBox_TermsOfUse.Checked = False
                Label_OTP.Visible = False
                TextBox_OTP.Visible = False
                LinkLabel_LoginLock.Visible = False
                LinkLabel_LoginLock.Visible = False

                CheckBox_TermsOfUse.Visible = True
                TextBox_ArgeeService.Visible = True
            End If
            If RadioButton_HadAccount.Checked = True Then
                Label_Username.Text = PF.GetWording("TabPage_AccountInfo_accountname", True)
                Label_Username.Visible = True
                TextBox_Username.Visible = True
                Label_Password.Visible = True
                TextBox_Password.Visible = True
                Label_EmailConfirm.Visible = False
                TextBox_EmailConfirm.Visible = False
                ' The confirm text is cleared, so a leftover value cannot affect the next
                ' registration check.
                TextBox_EmailConfirm.Text = ""

                Label_Email.Visible = False
                TextBox_Email.Visible = False
                TextBox_Email.Text = ""
                CheckBox_TermsOfUse.Enabled = False
                ' The terms are forced on and hidden for an existing account.
                CheckBox_TermsOfUse.Checked = True

                CheckBox_TermsOfUse.Visible = False
                TextBox_ArgeeService.Visible = False
                If LoginFailState <> "" Then
                    ' The lock link takes the hidden e-mail label's place, and the OTP controls
                    ' take the hidden confirm-password controls' places.
                    LinkLabel_LoginLock.Top = Label_Email.Top
                    LinkLabel_LoginLock.Left = Label_Email.Left
                    LinkLabel_LoginLock.Width = 195
                    LinkLabel_LoginLock.Height = 80

                    Label_OTP.Left = Label_EmailConfirm.Left
                    Label_OTP.Top = Label_EmailConfirm.Top

                    TextBox_OTP.Left = TextBox_EmailConfirm.Left
                    TextBox_OTP.Top = TextBox_EmailConfirm.Top
                    ' "504" empties and shows the OTP box. The next login sends the code typed
                    ' there.
                    If LoginFailState = "504" Then
                        TextBox_OTP.Text = ""

                        Label_OTP.Visible = True
                        TextBox_OTP.Visible = True
                        LinkLabel_LoginLock.Visible = False


                    ElseIf LoginFailState = "505" Then


                        Me.LinkLabel_LoginLock.Links.Clear()
                        ' "505" shows a single link covering the whole text. Its URL comes from
                        ' the wording table.
                        Me.LinkLabel_LoginLock.Text = PF.GetWording("otp.lockedup", True) & vbCrLf & PF.GetWording("otp.unlock", True)

                        Me.LinkLabel_LoginLock.Links.Add(0, Me.LinkLabel_LoginLock.Text.Length, PF.GetWording("URL_OTP_Unlock", True))

                        Label_OTP.Visible = False
                        TextBox_OTP.Visible = False
                        LinkLabel_LoginLock.Visible = True
                    ElseIf LoginFailState = "508" Then
                        ' "508" shows the same kind of link with a different wording and URL.
                        LinkLabel_LoginLock.Links.Clear()
                        LinkLabel_LoginLock.Visible = True
                        Me.LinkLabel_LoginLock.Text = PF.GetWording("otp.captcha", True)

                        Me.LinkLabel_LoginLock.Links.Add(0, Me.LinkLabel_LoginLock.Text.Length, PF.GetWording("URL_Captcha_Unlock", True))

                        Label_OTP.Visible = False
                        TextBox_OTP.Visible = False
                        LinkLabel_LoginLock.Visible = True
                    Else
                        ' Any other code hides the OTP controls. The lock link keeps whatever
                        ' visibility it had.
                        Label_OTP.Visible = False
                        TextBox_OTP.Visible = False
                    End If


                End If



            End If
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Offset from the cursor to the window's top-left corner, recorded on mouse down.
    ''' </summary>
    Private m_o As Point

    Private Sub Form2_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' The offset from the cursor to the window's corner, kept while the window is dragged.
        m_o = New Point(Me.Location.X - MousePosition.X, Me.Location.Y - MousePosition.Y)
    End Sub

    Private Sub PictureBox_Title_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Form2_MouseDown(sender, e)
    End Sub

    ''' <summary>
    ''' While the left button is held, the window is placed at the cursor plus the stored offset.
    ''' Example: window at (100,100) and mouse down at (150,120) give an offset of (-50,-20); moving
    ''' the cursor to (160,130) puts the window at (110,110).
    ''' </summary>
    Private Sub Form2_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        Try
            If e.Button = Windows.Forms.MouseButtons.Left Then

                Dim p As Point = System.Windows.Forms.Control.MousePosition
                p.Offset(m_o.X, m_o.Y)
                Me.Location = p

            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Same drag behaviour as the form body, so the window can also be dragged by its title
    ''' picture.
    ''' </summary>
    Private Sub PictureBox_Title_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_Title.MouseMove
        Try
            If e.Button = Windows.Forms.MouseButtons.Left Then

                Dim p As Point = System.Windows.Forms.Control.MousePosition
                p.Offset(m_o.X, m_o.Y)
                Me.Location = p

            End If
        Catch ex As Exception

        End Try
    End Sub


    Private Sub PictureBox_Close_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox_Close.Click
        Dim tmpFilePath As String = ""
        Dim PictureBox_Control As PictureBox = Nothing
        ' File.Exists returns False for an empty path, so the built-in pressed image is what gets
        ' shown.
        If System.IO.File.Exists(tmpFilePath) Then
            Dim tmp As Image = Bitmap.FromFile(tmpFilePath)
            PictureBox_Close.Image = tmp

        Else
            PictureBox_Close.Image = My.Resources.close_down
        End If
        ' Closing with Cancel tells the caller that the wizard did not finish.
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub PictureBox_Close_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim tmpFilePath As String = ""
        Dim PictureBox_Control As PictureBox = Nothing

        If System.IO.File.Exists(tmpFilePath) Then
            Dim tmp As Image = Bitmap.FromFile(tmpFilePath)
            PictureBox_Close.Image = tmp

        Else
            ' Restores the normal close image under the same empty-path check as the click
            ' handler.
            PictureBox_Close.Image = My.Resources.close
        End If
    End Sub

    ''' <summary>
    ''' The hover, leave and down images change only while the button is enabled, so a disabled
    ''' arrow keeps its disabled image.
    ''' </summary>
    Private Sub PictureBox_Last_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_Last.MouseMove
        If PictureBox_Last.Enabled = False Then
            Exit Sub
        End If
        PictureBox_Last.Image = My.Resources.arrow_l_over
    End Sub

    Private Sub PictureBox_Last_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBox_Last.MouseLeave
        If PictureBox_Last.Enabled = False Then
            Exit Sub
        End If
        PictureBox_Last.Image = My.Resources.arrow_l
    End Sub

    Private Sub PictureBox_Last_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_Last.MouseDown
        If PictureBox_Last.Enabled = False Then
            Exit Sub
        End If
        PictureBox_Last.Image = My.Resources.arrow_l_down
    End Sub

    Private Sub PictureBox_Next_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_Next.MouseMove
        If PictureBox_Next.Enabled = False Then
            Exit Sub
        End If
        PictureBox_Next.Image = My.Resources.arrow_r_over
    End Sub

    Private Sub PictureBox_Next_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBox_Next.MouseLeave
        If PictureBox_Next.Enabled = False Then
            Exit Sub
        End If
        PictureBox_Next.Image = My.Resources.arrow_r
    End Sub

    Private Sub PictureBox_Next_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_Next.MouseDown
        If PictureBox_Next.Enabled = False Then
            Exit Sub
        End If
        PictureBox_Next.Image = My.Resources.arrow_r_down
    End Sub

    ''' <summary>
    ''' Thread running CheckMBState. A new thread is created only when none exists or the last one
    ''' has finished.
    ''' </summary>
    Dim CheckThread As System.Threading.Thread
    Private Sub RunAutoAccountCheckThread()
        If CheckThread Is Nothing Then
            CheckThread = New System.Threading.Thread(AddressOf CheckMBState)
            CheckThread.IsBackground = True
            CheckThread.Start()
        Else
            If CheckThread.IsAlive = True Then
                ' A running check is not restarted. The caller's thread sleeps one second instead,
                ' which is what paces GetNewAccount's wait loop.
                System.Threading.Thread.Sleep(1000)
            Else
                CheckThread = New System.Threading.Thread(AddressOf CheckMBState)
                CheckThread.IsBackground = True
                CheckThread.Start()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Maps the self-activation answer to IsAutoAccount. Web-service and system-error answers leave
    ''' it at -1, which makes GetNewAccount wait or give up. An exception leaves the previous value
    ''' unchanged.
    ''' </summary>
    Private Sub CheckMBState()
        Try
            Dim DataObj As obsaZaDLL.ServerAPI.SelfActivation_Return = SAPI.API_SelfActivation()

            Select Case DataObj.ReturnState
                Case obsaZaDLL.ServerAPI.SelfActivation_ReturnState.UseWARService
                    IsAutoAccount = -1

                Case obsaZaDLL.ServerAPI.SelfActivation_ReturnState.UseAutoActivation
                    IsAutoAccount = 1
                    ' The auto-account credentials are kept for LoadStep, which checks their "@@"
                    ' prefix.
                    AutoAccount_UID = DataObj.Userid
                    AutoAccount_PWD = DataObj.UserPwd

                Case obsaZaDLL.ServerAPI.SelfActivation_ReturnState.UserRejectAutoActivation
                    IsAutoAccount = 0
                Case obsaZaDLL.ServerAPI.SelfActivation_ReturnState.CertificationInvalid
                    IsAutoAccount = 0
                Case obsaZaDLL.ServerAPI.SelfActivation_ReturnState.AccountExist
                    IsAutoAccount = 0
                Case obsaZaDLL.ServerAPI.SelfActivation_ReturnState.SystemError
                    IsAutoAccount = -1
            End Select

        Catch ex As Exception

        End Try

    End Sub

    Private Sub LoginCheckTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles LoginCheckTimer.Tick
        ' Stopped during the check, so ticks do not pile up. It restarts only while credentials
        ' are missing or still belong to an auto account.
        LoginCheckTimer.Stop()
        If PF.USERID_Is_Null = True Or PF.userPassword_Is_Null = True Then
            LoginCheckTimer.Start()
        ElseIf PF.UserIdIsAutoAccount = True Then
            LoginCheckTimer.Start()
        Else
            ' Once PF holds non-auto credentials, the wizard finishes without further user input.
            LeaveWizard()
        End If
    End Sub

    Private Sub LinkLabel_LoginLock_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel_LoginLock.LinkClicked
        Try
            Dim rtn As String = e.Link.LinkData
            ' A URL ending in "?v=" gets the encoded authentication string appended before it is
            ' opened with the system's default handler.
            If rtn.EndsWith("?v=") Then
                rtn &= PF.UrlEncodeWebAuthenString()
            End If
            System.Diagnostics.Process.Start(rtn)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub TextBox_OTP_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox_OTP.KeyPress
        ' An OTP edit re-runs the form check, which trims the code and colours it.
        CheckLoginForm()
    End Sub

    Private Sub TextBox_OTP_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox_OTP.TextChanged
        CheckLoginForm()
    End Sub

    ''' <summary>
    ''' The login poll ends with the wizard, so no later tick can leave a closed wizard.
    ''' </summary>
    Private Sub GalviZoWizard_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        If LoginCheckTimer IsNot Nothing Then
            LoginCheckTimer.Stop()
            LoginCheckTimer.Dispose()
            ' Setting the field to Nothing also makes LoadStep's null check skip the disposed
            ' timer.
            LoginCheckTimer = Nothing
        End If
    End Sub
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MySyncFolderWizard
    Inherits System.Windows.Forms.Form

    'Form 覆寫 Dispose 以清除元件清單。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    '為 Windows Form 設計工具的必要項
    Private components As System.ComponentModel.IContainer

    '注意: 以下為 Windows Form 設計工具所需的程序
    '可以使用 Windows Form 設計工具進行修改。  
    '請不要使用程式碼編輯器進行修改。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim CheckBoxButtonStyle1 As LidorSystems.IntegralUI.Controls.Style.CheckBoxButtonStyle = New LidorSystems.IntegralUI.Controls.Style.CheckBoxButtonStyle
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MySyncFolderWizard))
        Me.Label_Title = New System.Windows.Forms.Label
        Me.PictureBox_Next = New System.Windows.Forms.PictureBox
        Me.PictureBox_Last = New System.Windows.Forms.PictureBox
        Me.PictureBox_Close = New System.Windows.Forms.PictureBox
        Me.PictureBox_Title = New System.Windows.Forms.PictureBox
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog
        Me.PictureBox_Right = New System.Windows.Forms.PictureBox
        Me.Panel_Step2 = New System.Windows.Forms.Panel
        Me.CheckBox_CreateShortcut = New LidorSystems.IntegralUI.Controls.CheckBox
        Me.Label_Step2_Des2 = New System.Windows.Forms.Label
        Me.Button_UserSelect = New System.Windows.Forms.Button
        Me.TextBox_UserSelect = New System.Windows.Forms.TextBox
        Me.Label_Step2_Des1 = New System.Windows.Forms.Label
        Me.Panel_Login = New System.Windows.Forms.Panel
        Me.TextBox_OTP = New System.Windows.Forms.TextBox
        Me.Label_OTP = New System.Windows.Forms.Label
        Me.LinkLabel_LoginLock = New System.Windows.Forms.LinkLabel
        Me.CheckBox_TermsOfUse = New System.Windows.Forms.CheckBox
        Me.TextBox_ArgeeService = New System.Windows.Forms.TextBox
        Me.Label_Email = New System.Windows.Forms.Label
        Me.TextBox_Email = New System.Windows.Forms.TextBox
        Me.Label_EmailConfirm = New System.Windows.Forms.Label
        Me.TextBox_EmailConfirm = New System.Windows.Forms.TextBox
        Me.Label_Password = New System.Windows.Forms.Label
        Me.TextBox_Password = New System.Windows.Forms.TextBox
        Me.Label_Username = New System.Windows.Forms.Label
        Me.TextBox_Username = New System.Windows.Forms.TextBox
        Me.RadioButton_GetNewAccount = New System.Windows.Forms.RadioButton
        Me.RadioButton_HadAccount = New System.Windows.Forms.RadioButton
        Me.Panel_Step5 = New System.Windows.Forms.Panel
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.Label_Step5_Info = New System.Windows.Forms.Label
        Me.Panel_Step4 = New System.Windows.Forms.Panel
        Me.PictureBox2 = New System.Windows.Forms.PictureBox
        Me.Label_Step4_Info = New System.Windows.Forms.Label
        Me.Panel_Step3 = New System.Windows.Forms.Panel
        Me.PictureBox3 = New System.Windows.Forms.PictureBox
        Me.Label_Step3_info3 = New System.Windows.Forms.Label
        Me.Label_Step3_info2 = New System.Windows.Forms.Label
        Me.PictureBox_Step3_pic3 = New System.Windows.Forms.PictureBox
        Me.PictureBox_Step3_pic2 = New System.Windows.Forms.PictureBox
        Me.Label_Step3_Info = New System.Windows.Forms.Label
        Me.RichTextBox_Text = New TransparentRichTextBox.TransparentRichTextBox
        CType(Me.PictureBox_Next, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox_Last, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox_Close, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox_Title, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox_Right, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel_Step2.SuspendLayout()
        CType(Me.CheckBox_CreateShortcut, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel_Login.SuspendLayout()
        Me.Panel_Step5.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel_Step4.SuspendLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel_Step3.SuspendLayout()
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox_Step3_pic3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox_Step3_pic2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label_Title
        '
        Me.Label_Title.BackColor = System.Drawing.Color.Transparent
        Me.Label_Title.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.Label_Title.Location = New System.Drawing.Point(43, 99)
        Me.Label_Title.Name = "Label_Title"
        Me.Label_Title.Size = New System.Drawing.Size(484, 44)
        Me.Label_Title.TabIndex = 68
        Me.Label_Title.Text = "Starting now! Backup a folder from your PC"
        '
        'PictureBox_Next
        '
        Me.PictureBox_Next.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox_Next.Image = Global.RalbeVo.My.Resources.Resources.arrow_r
        Me.PictureBox_Next.Location = New System.Drawing.Point(305, 407)
        Me.PictureBox_Next.Name = "PictureBox_Next"
        Me.PictureBox_Next.Size = New System.Drawing.Size(40, 40)
        Me.PictureBox_Next.TabIndex = 69
        Me.PictureBox_Next.TabStop = False
        '
        'PictureBox_Last
        '
        Me.PictureBox_Last.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox_Last.Image = Global.RalbeVo.My.Resources.Resources.arrow_l
        Me.PictureBox_Last.Location = New System.Drawing.Point(225, 407)
        Me.PictureBox_Last.Name = "PictureBox_Last"
        Me.PictureBox_Last.Size = New System.Drawing.Size(40, 40)
        Me.PictureBox_Last.TabIndex = 70
        Me.PictureBox_Last.TabStop = False
        '
        'PictureBox_Close
        '
        Me.PictureBox_Close.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox_Close.Enabled = False
        Me.PictureBox_Close.Location = New System.Drawing.Point(761, 3)
        Me.PictureBox_Close.Name = "PictureBox_Close"
        Me.PictureBox_Close.Size = New System.Drawing.Size(35, 35)
        Me.PictureBox_Close.TabIndex = 72
        Me.PictureBox_Close.TabStop = False
        Me.PictureBox_Close.Visible = False
        '
        'PictureBox_Title
        '
        Me.PictureBox_Title.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox_Title.Location = New System.Drawing.Point(0, 0)
        Me.PictureBox_Title.Name = "PictureBox_Title"
        Me.PictureBox_Title.Size = New System.Drawing.Size(578, 40)
        Me.PictureBox_Title.TabIndex = 71
        Me.PictureBox_Title.TabStop = False
        '
        'PictureBox_Right
        '
        Me.PictureBox_Right.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox_Right.Image = Global.RalbeVo.My.Resources.Resources.mysyncfolder_photo
        Me.PictureBox_Right.Location = New System.Drawing.Point(578, 130)
        Me.PictureBox_Right.Name = "PictureBox_Right"
        Me.PictureBox_Right.Size = New System.Drawing.Size(182, 203)
        Me.PictureBox_Right.TabIndex = 75
        Me.PictureBox_Right.TabStop = False
        Me.PictureBox_Right.Visible = False
        '
        'Panel_Step2
        '
        Me.Panel_Step2.BackColor = System.Drawing.Color.Transparent
        Me.Panel_Step2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel_Step2.Controls.Add(Me.CheckBox_CreateShortcut)
        Me.Panel_Step2.Controls.Add(Me.Label_Step2_Des2)
        Me.Panel_Step2.Controls.Add(Me.Button_UserSelect)
        Me.Panel_Step2.Controls.Add(Me.TextBox_UserSelect)
        Me.Panel_Step2.Controls.Add(Me.Label_Step2_Des1)
        Me.Panel_Step2.Location = New System.Drawing.Point(88, 297)
        Me.Panel_Step2.Name = "Panel_Step2"
        Me.Panel_Step2.Size = New System.Drawing.Size(469, 160)
        Me.Panel_Step2.TabIndex = 76
        '
        'CheckBox_CreateShortcut
        '
        CheckBoxButtonStyle1.ButtonSize = New System.Drawing.Size(18, 18)
        Me.CheckBox_CreateShortcut.CheckButtonStyle = CheckBoxButtonStyle1
        Me.CheckBox_CreateShortcut.Location = New System.Drawing.Point(18, 70)
        Me.CheckBox_CreateShortcut.Name = "CheckBox_CreateShortcut"
        Me.CheckBox_CreateShortcut.Size = New System.Drawing.Size(446, 22)
        Me.CheckBox_CreateShortcut.TabIndex = 37
        Me.CheckBox_CreateShortcut.Text = "Create shortcut on my Desktop"
        '
        'Label_Step2_Des2
        '
        Me.Label_Step2_Des2.ForeColor = System.Drawing.Color.DimGray
        Me.Label_Step2_Des2.Location = New System.Drawing.Point(16, 120)
        Me.Label_Step2_Des2.Name = "Label_Step2_Des2"
        Me.Label_Step2_Des2.Size = New System.Drawing.Size(439, 28)
        Me.Label_Step2_Des2.TabIndex = 27
        Me.Label_Step2_Des2.Text = "You are always able to add more directories from Baked up rules later "
        '
        'Button_UserSelect
        '
        Me.Button_UserSelect.Location = New System.Drawing.Point(315, 38)
        Me.Button_UserSelect.Name = "Button_UserSelect"
        Me.Button_UserSelect.Size = New System.Drawing.Size(110, 23)
        Me.Button_UserSelect.TabIndex = 26
        Me.Button_UserSelect.Text = "Browse..."
        Me.Button_UserSelect.UseVisualStyleBackColor = True
        '
        'TextBox_UserSelect
        '
        Me.TextBox_UserSelect.Location = New System.Drawing.Point(18, 39)
        Me.TextBox_UserSelect.Name = "TextBox_UserSelect"
        Me.TextBox_UserSelect.Size = New System.Drawing.Size(297, 22)
        Me.TextBox_UserSelect.TabIndex = 25
        '
        'Label_Step2_Des1
        '
        Me.Label_Step2_Des1.Location = New System.Drawing.Point(16, 7)
        Me.Label_Step2_Des1.Name = "Label_Step2_Des1"
        Me.Label_Step2_Des1.Size = New System.Drawing.Size(439, 28)
        Me.Label_Step2_Des1.TabIndex = 21
        Me.Label_Step2_Des1.Text = "Choose a folder to start backup or set your own directory"
        '
        'Panel_Login
        '
        Me.Panel_Login.BackColor = System.Drawing.Color.Transparent
        Me.Panel_Login.Controls.Add(Me.TextBox_OTP)
        Me.Panel_Login.Controls.Add(Me.Label_OTP)
        Me.Panel_Login.Controls.Add(Me.LinkLabel_LoginLock)
        Me.Panel_Login.Controls.Add(Me.CheckBox_TermsOfUse)
        Me.Panel_Login.Controls.Add(Me.TextBox_ArgeeService)
        Me.Panel_Login.Controls.Add(Me.Label_Email)
        Me.Panel_Login.Controls.Add(Me.TextBox_Email)
        Me.Panel_Login.Controls.Add(Me.Label_EmailConfirm)
        Me.Panel_Login.Controls.Add(Me.TextBox_EmailConfirm)
        Me.Panel_Login.Controls.Add(Me.Label_Password)
        Me.Panel_Login.Controls.Add(Me.TextBox_Password)
        Me.Panel_Login.Controls.Add(Me.Label_Username)
        Me.Panel_Login.Controls.Add(Me.TextBox_Username)
        Me.Panel_Login.Controls.Add(Me.RadioButton_GetNewAccount)
        Me.Panel_Login.Controls.Add(Me.RadioButton_HadAccount)
        Me.Panel_Login.Location = New System.Drawing.Point(129, 48)
        Me.Panel_Login.Name = "Panel_Login"
        Me.Panel_Login.Size = New System.Drawing.Size(481, 243)
        Me.Panel_Login.TabIndex = 77
        '
        'TextBox_OTP
        '
        Me.TextBox_OTP.Location = New System.Drawing.Point(255, 116)
        Me.TextBox_OTP.MaxLength = 6
        Me.TextBox_OTP.Name = "TextBox_OTP"
        Me.TextBox_OTP.Size = New System.Drawing.Size(194, 22)
        Me.TextBox_OTP.TabIndex = 21
        Me.TextBox_OTP.Visible = False
        '
        'Label_OTP
        '
        Me.Label_OTP.AutoSize = True
        Me.Label_OTP.ForeColor = System.Drawing.Color.Red
        Me.Label_OTP.Location = New System.Drawing.Point(259, 101)
        Me.Label_OTP.Name = "Label_OTP"
        Me.Label_OTP.Size = New System.Drawing.Size(104, 12)
        Me.Label_OTP.TabIndex = 20
        Me.Label_OTP.Text = "請輸入Security code"
        Me.Label_OTP.Visible = False
        '
        'LinkLabel_LoginLock
        '
        Me.LinkLabel_LoginLock.Location = New System.Drawing.Point(342, 58)
        Me.LinkLabel_LoginLock.Name = "LinkLabel_LoginLock"
        Me.LinkLabel_LoginLock.Size = New System.Drawing.Size(101, 12)
        Me.LinkLabel_LoginLock.TabIndex = 19
        Me.LinkLabel_LoginLock.TabStop = True
        Me.LinkLabel_LoginLock.Text = "Login Lock"
        Me.LinkLabel_LoginLock.Visible = False
        '
        'CheckBox_TermsOfUse
        '
        Me.CheckBox_TermsOfUse.AutoSize = True
        Me.CheckBox_TermsOfUse.Location = New System.Drawing.Point(33, 142)
        Me.CheckBox_TermsOfUse.Name = "CheckBox_TermsOfUse"
        Me.CheckBox_TermsOfUse.Size = New System.Drawing.Size(84, 16)
        Me.CheckBox_TermsOfUse.TabIndex = 14
        Me.CheckBox_TermsOfUse.Text = "Terms of use"
        Me.CheckBox_TermsOfUse.UseVisualStyleBackColor = True
        '
        'TextBox_ArgeeService
        '
        Me.TextBox_ArgeeService.Location = New System.Drawing.Point(33, 164)
        Me.TextBox_ArgeeService.Multiline = True
        Me.TextBox_ArgeeService.Name = "TextBox_ArgeeService"
        Me.TextBox_ArgeeService.ReadOnly = True
        Me.TextBox_ArgeeService.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBox_ArgeeService.Size = New System.Drawing.Size(416, 69)
        Me.TextBox_ArgeeService.TabIndex = 10
        Me.TextBox_ArgeeService.Text = resources.GetString("TextBox_ArgeeService.Text")
        '
        'Label_Email
        '
        Me.Label_Email.AutoSize = True
        Me.Label_Email.Location = New System.Drawing.Point(253, 58)
        Me.Label_Email.Name = "Label_Email"
        Me.Label_Email.Size = New System.Drawing.Size(32, 12)
        Me.Label_Email.TabIndex = 9
        Me.Label_Email.Text = "Email"
        Me.Label_Email.Visible = False
        '
        'TextBox_Email
        '
        Me.TextBox_Email.Location = New System.Drawing.Point(255, 73)
        Me.TextBox_Email.MaxLength = 256
        Me.TextBox_Email.Name = "TextBox_Email"
        Me.TextBox_Email.Size = New System.Drawing.Size(194, 22)
        Me.TextBox_Email.TabIndex = 8
        Me.TextBox_Email.Visible = False
        '
        'Label_EmailConfirm
        '
        Me.Label_EmailConfirm.AutoSize = True
        Me.Label_EmailConfirm.Location = New System.Drawing.Point(253, 101)
        Me.Label_EmailConfirm.Name = "Label_EmailConfirm"
        Me.Label_EmailConfirm.Size = New System.Drawing.Size(75, 12)
        Me.Label_EmailConfirm.TabIndex = 7
        Me.Label_EmailConfirm.Text = "Email Confirm"
        Me.Label_EmailConfirm.Visible = False
        '
        'TextBox_EmailConfirm
        '
        Me.TextBox_EmailConfirm.Location = New System.Drawing.Point(255, 116)
        Me.TextBox_EmailConfirm.MaxLength = 256
        Me.TextBox_EmailConfirm.Name = "TextBox_EmailConfirm"
        Me.TextBox_EmailConfirm.Size = New System.Drawing.Size(194, 22)
        Me.TextBox_EmailConfirm.TabIndex = 10
        Me.TextBox_EmailConfirm.Visible = False
        '
        'Label_Password
        '
        Me.Label_Password.AutoSize = True
        Me.Label_Password.Location = New System.Drawing.Point(31, 100)
        Me.Label_Password.Name = "Label_Password"
        Me.Label_Password.Size = New System.Drawing.Size(48, 12)
        Me.Label_Password.TabIndex = 5
        Me.Label_Password.Text = "Password"
        '
        'TextBox_Password
        '
        Me.TextBox_Password.Location = New System.Drawing.Point(33, 115)
        Me.TextBox_Password.MaxLength = 25
        Me.TextBox_Password.Name = "TextBox_Password"
        Me.TextBox_Password.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.TextBox_Password.Size = New System.Drawing.Size(194, 22)
        Me.TextBox_Password.TabIndex = 4
        '
        'Label_Username
        '
        Me.Label_Username.AutoSize = True
        Me.Label_Username.Location = New System.Drawing.Point(31, 58)
        Me.Label_Username.Name = "Label_Username"
        Me.Label_Username.Size = New System.Drawing.Size(54, 12)
        Me.Label_Username.TabIndex = 3
        Me.Label_Username.Text = "User name"
        '
        'TextBox_Username
        '
        Me.TextBox_Username.Location = New System.Drawing.Point(33, 73)
        Me.TextBox_Username.MaxLength = 256
        Me.TextBox_Username.Name = "TextBox_Username"
        Me.TextBox_Username.Size = New System.Drawing.Size(194, 22)
        Me.TextBox_Username.TabIndex = 2
        '
        'RadioButton_GetNewAccount
        '
        Me.RadioButton_GetNewAccount.BackColor = System.Drawing.Color.Transparent
        Me.RadioButton_GetNewAccount.CheckAlign = System.Drawing.ContentAlignment.TopLeft
        Me.RadioButton_GetNewAccount.Location = New System.Drawing.Point(251, 13)
        Me.RadioButton_GetNewAccount.Name = "RadioButton_GetNewAccount"
        Me.RadioButton_GetNewAccount.Size = New System.Drawing.Size(212, 44)
        Me.RadioButton_GetNewAccount.TabIndex = 1
        Me.RadioButton_GetNewAccount.Text = "Get New Account"
        Me.RadioButton_GetNewAccount.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.RadioButton_GetNewAccount.UseVisualStyleBackColor = False
        '
        'RadioButton_HadAccount
        '
        Me.RadioButton_HadAccount.CheckAlign = System.Drawing.ContentAlignment.TopLeft
        Me.RadioButton_HadAccount.Checked = True
        Me.RadioButton_HadAccount.Location = New System.Drawing.Point(33, 13)
        Me.RadioButton_HadAccount.Name = "RadioButton_HadAccount"
        Me.RadioButton_HadAccount.Size = New System.Drawing.Size(212, 42)
        Me.RadioButton_HadAccount.TabIndex = 0
        Me.RadioButton_HadAccount.TabStop = True
        Me.RadioButton_HadAccount.Text = "I already have an account"
        Me.RadioButton_HadAccount.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.RadioButton_HadAccount.UseVisualStyleBackColor = True
        '
        'Panel_Step5
        '
        Me.Panel_Step5.BackColor = System.Drawing.Color.Transparent
        Me.Panel_Step5.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel_Step5.Controls.Add(Me.PictureBox1)
        Me.Panel_Step5.Controls.Add(Me.Label_Step5_Info)
        Me.Panel_Step5.Location = New System.Drawing.Point(563, 339)
        Me.Panel_Step5.Name = "Panel_Step5"
        Me.Panel_Step5.Size = New System.Drawing.Size(481, 254)
        Me.Panel_Step5.TabIndex = 80
        Me.Panel_Step5.Visible = False
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = Global.RalbeVo.My.Resources.Resources.mySync_step5_photo
        Me.PictureBox1.Location = New System.Drawing.Point(70, 44)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(328, 179)
        Me.PictureBox1.TabIndex = 1
        Me.PictureBox1.TabStop = False
        '
        'Label_Step5_Info
        '
        Me.Label_Step5_Info.Location = New System.Drawing.Point(19, 9)
        Me.Label_Step5_Info.Name = "Label_Step5_Info"
        Me.Label_Step5_Info.Size = New System.Drawing.Size(436, 30)
        Me.Label_Step5_Info.TabIndex = 0
        Me.Label_Step5_Info.Text = "Anywhere accessing, keep latest backed up version with you" & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'Panel_Step4
        '
        Me.Panel_Step4.BackColor = System.Drawing.Color.Transparent
        Me.Panel_Step4.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel_Step4.Controls.Add(Me.PictureBox2)
        Me.Panel_Step4.Controls.Add(Me.Label_Step4_Info)
        Me.Panel_Step4.Location = New System.Drawing.Point(44, 384)
        Me.Panel_Step4.Name = "Panel_Step4"
        Me.Panel_Step4.Size = New System.Drawing.Size(481, 254)
        Me.Panel_Step4.TabIndex = 81
        Me.Panel_Step4.Visible = False
        '
        'PictureBox2
        '
        Me.PictureBox2.Image = Global.RalbeVo.My.Resources.Resources.mySync_step4_photo
        Me.PictureBox2.Location = New System.Drawing.Point(63, 44)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(337, 205)
        Me.PictureBox2.TabIndex = 1
        Me.PictureBox2.TabStop = False
        '
        'Label_Step4_Info
        '
        Me.Label_Step4_Info.Location = New System.Drawing.Point(19, 9)
        Me.Label_Step4_Info.Name = "Label_Step4_Info"
        Me.Label_Step4_Info.Size = New System.Drawing.Size(436, 30)
        Me.Label_Step4_Info.TabIndex = 0
        Me.Label_Step4_Info.Text = "You may also right click on a folder to backup "
        '
        'Panel_Step3
        '
        Me.Panel_Step3.BackColor = System.Drawing.Color.Transparent
        Me.Panel_Step3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel_Step3.Controls.Add(Me.PictureBox3)
        Me.Panel_Step3.Controls.Add(Me.Label_Step3_info3)
        Me.Panel_Step3.Controls.Add(Me.Label_Step3_info2)
        Me.Panel_Step3.Controls.Add(Me.PictureBox_Step3_pic3)
        Me.Panel_Step3.Controls.Add(Me.PictureBox_Step3_pic2)
        Me.Panel_Step3.Controls.Add(Me.Label_Step3_Info)
        Me.Panel_Step3.Location = New System.Drawing.Point(14, 250)
        Me.Panel_Step3.Name = "Panel_Step3"
        Me.Panel_Step3.Size = New System.Drawing.Size(481, 224)
        Me.Panel_Step3.TabIndex = 82
        Me.Panel_Step3.Visible = False
        '
        'PictureBox3
        '
        Me.PictureBox3.Image = Global.RalbeVo.My.Resources.Resources.mySync_step3_info1
        Me.PictureBox3.Location = New System.Drawing.Point(29, 63)
        Me.PictureBox3.Name = "PictureBox3"
        Me.PictureBox3.Size = New System.Drawing.Size(161, 145)
        Me.PictureBox3.TabIndex = 5
        Me.PictureBox3.TabStop = False
        '
        'Label_Step3_info3
        '
        Me.Label_Step3_info3.AutoSize = True
        Me.Label_Step3_info3.Location = New System.Drawing.Point(290, 95)
        Me.Label_Step3_info3.Name = "Label_Step3_info3"
        Me.Label_Step3_info3.Size = New System.Drawing.Size(81, 12)
        Me.Label_Step3_info3.TabIndex = 4
        Me.Label_Step3_info3.Text = "Finished backup"
        '
        'Label_Step3_info2
        '
        Me.Label_Step3_info2.AutoSize = True
        Me.Label_Step3_info2.Location = New System.Drawing.Point(290, 162)
        Me.Label_Step3_info2.Name = "Label_Step3_info2"
        Me.Label_Step3_info2.Size = New System.Drawing.Size(110, 12)
        Me.Label_Step3_info2.TabIndex = 3
        Me.Label_Step3_info2.Text = "Awaiting to be backup"
        '
        'PictureBox_Step3_pic3
        '
        Me.PictureBox_Step3_pic3.Image = Global.RalbeVo.My.Resources.Resources.mySync_step3_info3
        Me.PictureBox_Step3_pic3.Location = New System.Drawing.Point(237, 144)
        Me.PictureBox_Step3_pic3.Name = "PictureBox_Step3_pic3"
        Me.PictureBox_Step3_pic3.Size = New System.Drawing.Size(48, 50)
        Me.PictureBox_Step3_pic3.TabIndex = 2
        Me.PictureBox_Step3_pic3.TabStop = False
        '
        'PictureBox_Step3_pic2
        '
        Me.PictureBox_Step3_pic2.Image = Global.RalbeVo.My.Resources.Resources.mySync_step3_info2
        Me.PictureBox_Step3_pic2.Location = New System.Drawing.Point(237, 75)
        Me.PictureBox_Step3_pic2.Name = "PictureBox_Step3_pic2"
        Me.PictureBox_Step3_pic2.Size = New System.Drawing.Size(48, 50)
        Me.PictureBox_Step3_pic2.TabIndex = 1
        Me.PictureBox_Step3_pic2.TabStop = False
        '
        'Label_Step3_Info
        '
        Me.Label_Step3_Info.Location = New System.Drawing.Point(19, 18)
        Me.Label_Step3_Info.Name = "Label_Step3_Info"
        Me.Label_Step3_Info.Size = New System.Drawing.Size(436, 38)
        Me.Label_Step3_Info.TabIndex = 0
        Me.Label_Step3_Info.Text = "Instantly noticing backup status from colored status shown on the file"
        '
        'RichTextBox_Text
        '
        Me.RichTextBox_Text.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.RichTextBox_Text.Location = New System.Drawing.Point(718, 310)
        Me.RichTextBox_Text.Name = "RichTextBox_Text"
        Me.RichTextBox_Text.ReadOnly = True
        Me.RichTextBox_Text.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.None
        Me.RichTextBox_Text.Size = New System.Drawing.Size(483, 223)
        Me.RichTextBox_Text.TabIndex = 83
        Me.RichTextBox_Text.Text = "Text"
        '
        'MySyncFolderWizard
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackgroundImage = Global.RalbeVo.My.Resources.Resources.guide_step2_bg
        Me.ClientSize = New System.Drawing.Size(574, 450)
        Me.Controls.Add(Me.RichTextBox_Text)
        Me.Controls.Add(Me.Panel_Step3)
        Me.Controls.Add(Me.Panel_Step4)
        Me.Controls.Add(Me.Panel_Step5)
        Me.Controls.Add(Me.Panel_Login)
        Me.Controls.Add(Me.Panel_Step2)
        Me.Controls.Add(Me.PictureBox_Right)
        Me.Controls.Add(Me.PictureBox_Close)
        Me.Controls.Add(Me.PictureBox_Title)
        Me.Controls.Add(Me.PictureBox_Last)
        Me.Controls.Add(Me.PictureBox_Next)
        Me.Controls.Add(Me.Label_Title)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "MySyncFolderWizard"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "MySyncFolder"
        CType(Me.PictureBox_Next, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox_Last, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox_Close, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox_Title, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox_Right, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel_Step2.ResumeLayout(False)
        Me.Panel_Step2.PerformLayout()
        CType(Me.CheckBox_CreateShortcut, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel_Login.ResumeLayout(False)
        Me.Panel_Login.PerformLayout()
        Me.Panel_Step5.ResumeLayout(False)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel_Step4.ResumeLayout(False)
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel_Step3.ResumeLayout(False)
        Me.Panel_Step3.PerformLayout()
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox_Step3_pic3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox_Step3_pic2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label_Title As System.Windows.Forms.Label
    Friend WithEvents PictureBox_Next As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox_Last As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox_Close As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox_Title As System.Windows.Forms.PictureBox
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents PictureBox_Right As System.Windows.Forms.PictureBox
    Friend WithEvents Panel_Step2 As System.Windows.Forms.Panel
    Friend WithEvents Label_Step2_Des2 As System.Windows.Forms.Label
    Friend WithEvents Button_UserSelect As System.Windows.Forms.Button
    Friend WithEvents TextBox_UserSelect As System.Windows.Forms.TextBox
    Friend WithEvents Label_Step2_Des1 As System.Windows.Forms.Label
    Friend WithEvents Panel_Login As System.Windows.Forms.Panel
    Friend WithEvents TextBox_ArgeeService As System.Windows.Forms.TextBox
    Friend WithEvents Label_Email As System.Windows.Forms.Label
    Friend WithEvents TextBox_Email As System.Windows.Forms.TextBox
    Friend WithEvents Label_EmailConfirm As System.Windows.Forms.Label
    Friend WithEvents TextBox_EmailConfirm As System.Windows.Forms.TextBox
    Friend WithEvents Label_Password As System.Windows.Forms.Label
    Friend WithEvents TextBox_Password As System.Windows.Forms.TextBox
    Friend WithEvents Label_Username As System.Windows.Forms.Label
    Friend WithEvents TextBox_Username As System.Windows.Forms.TextBox
    Friend WithEvents RadioButton_GetNewAccount As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton_HadAccount As System.Windows.Forms.RadioButton
    Friend WithEvents CheckBox_CreateShortcut As LidorSystems.IntegralUI.Controls.CheckBox
    Friend WithEvents Panel_Step5 As System.Windows.Forms.Panel
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Label_Step5_Info As System.Windows.Forms.Label
    Friend WithEvents Panel_Step4 As System.Windows.Forms.Panel
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents Label_Step4_Info As System.Windows.Forms.Label
    Friend WithEvents Panel_Step3 As System.Windows.Forms.Panel
    Friend WithEvents Label_Step3_info3 As System.Windows.Forms.Label
    Friend WithEvents Label_Step3_info2 As System.Windows.Forms.Label
    Friend WithEvents PictureBox_Step3_pic3 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox_Step3_pic2 As System.Windows.Forms.PictureBox
    Friend WithEvents Label_Step3_Info As System.Windows.Forms.Label
    Friend WithEvents PictureBox3 As System.Windows.Forms.PictureBox
    Friend WithEvents RichTextBox_Text As TransparentRichTextBox.TransparentRichTextBox
    Friend WithEvents CheckBox_TermsOfUse As System.Windows.Forms.CheckBox
    Friend WithEvents TextBox_OTP As System.Windows.Forms.TextBox
    Friend WithEvents Label_OTP As System.Windows.Forms.Label
    Friend WithEvents LinkLabel_LoginLock As System.Windows.Forms.LinkLabel
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CalendarWizard
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CalendarWizard))
        Me.Label_Title = New System.Windows.Forms.Label
        Me.PictureBox_Next = New System.Windows.Forms.PictureBox
        Me.PictureBox_Last = New System.Windows.Forms.PictureBox
        Me.PictureBox_Close = New System.Windows.Forms.PictureBox
        Me.PictureBox_Title = New System.Windows.Forms.PictureBox
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog
        Me.PictureBox_Right = New System.Windows.Forms.PictureBox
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
        Me.RichTextBox_Text = New TransparentRichTextBox.TransparentRichTextBox
        CType(Me.PictureBox_Next, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox_Last, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox_Close, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox_Title, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox_Right, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel_Login.SuspendLayout()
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
        Me.PictureBox_Next.Image = My.Resources.Resources.arrow_r
        Me.PictureBox_Next.Location = New System.Drawing.Point(305, 407)
        Me.PictureBox_Next.Name = "PictureBox_Next"
        Me.PictureBox_Next.Size = New System.Drawing.Size(40, 40)
        Me.PictureBox_Next.TabIndex = 69
        Me.PictureBox_Next.TabStop = False
        '
        'PictureBox_Last
        '
        Me.PictureBox_Last.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox_Last.Image = My.Resources.Resources.arrow_l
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
        Me.PictureBox_Title.Size = New System.Drawing.Size(645, 40)
        Me.PictureBox_Title.TabIndex = 71
        Me.PictureBox_Title.TabStop = False
        '
        'PictureBox_Right
        '
        Me.PictureBox_Right.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox_Right.Image = My.Resources.Resources.calendar_photo
        Me.PictureBox_Right.Location = New System.Drawing.Point(563, 132)
        Me.PictureBox_Right.Name = "PictureBox_Right"
        Me.PictureBox_Right.Size = New System.Drawing.Size(235, 189)
        Me.PictureBox_Right.TabIndex = 75
        Me.PictureBox_Right.TabStop = False
        Me.PictureBox_Right.Visible = False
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
        Me.Panel_Login.Location = New System.Drawing.Point(46, 146)
        Me.Panel_Login.Name = "Panel_Login"
        Me.Panel_Login.Size = New System.Drawing.Size(481, 243)
        Me.Panel_Login.TabIndex = 76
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
        Me.LinkLabel_LoginLock.Location = New System.Drawing.Point(344, 58)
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
        'RichTextBox_Text
        '
        Me.RichTextBox_Text.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.RichTextBox_Text.Location = New System.Drawing.Point(595, 374)
        Me.RichTextBox_Text.Name = "RichTextBox_Text"
        Me.RichTextBox_Text.ReadOnly = True
        Me.RichTextBox_Text.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.None
        Me.RichTextBox_Text.Size = New System.Drawing.Size(483, 223)
        Me.RichTextBox_Text.TabIndex = 83
        Me.RichTextBox_Text.Text = "Text"
        '
        'CalendarWizard
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackgroundImage = My.Resources.Resources.guide_step2_bg
        Me.ClientSize = New System.Drawing.Size(574, 450)
        Me.Controls.Add(Me.RichTextBox_Text)
        Me.Controls.Add(Me.Panel_Login)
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
        Me.Name = "CalendarWizard"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Calendar"
        CType(Me.PictureBox_Next, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox_Last, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox_Close, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox_Title, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox_Right, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel_Login.ResumeLayout(False)
        Me.Panel_Login.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label_Title As System.Windows.Forms.Label
    Friend WithEvents PictureBox_Next As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox_Last As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox_Close As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox_Title As System.Windows.Forms.PictureBox
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents PictureBox_Right As System.Windows.Forms.PictureBox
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
    Friend WithEvents RichTextBox_Text As TransparentRichTextBox.TransparentRichTextBox
    Friend WithEvents CheckBox_TermsOfUse As System.Windows.Forms.CheckBox
    Friend WithEvents TextBox_OTP As System.Windows.Forms.TextBox
    Friend WithEvents Label_OTP As System.Windows.Forms.Label
    Friend WithEvents LinkLabel_LoginLock As System.Windows.Forms.LinkLabel
End Class

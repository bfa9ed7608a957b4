Partial Class BackupSetting
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim ControlColorStyle1 As LidorSystems.IntegralUI.Style.ControlColorStyle = New LidorSystems.IntegralUI.Style.ControlColorStyle
        Dim ControlFormatStyle1 As LidorSystems.IntegralUI.Style.ControlFormatStyle = New LidorSystems.IntegralUI.Style.ControlFormatStyle
        Dim BorderCornerShape1 As LidorSystems.IntegralUI.Style.BorderCornerShape = New LidorSystems.IntegralUI.Style.BorderCornerShape
        Dim TabPageColorStyle1 As LidorSystems.IntegralUI.Containers.Style.TabPageColorStyle = New LidorSystems.IntegralUI.Containers.Style.TabPageColorStyle
        Dim CommandButtonFormatStyle1 As LidorSystems.IntegralUI.Controls.Style.CommandButtonFormatStyle = New LidorSystems.IntegralUI.Controls.Style.CommandButtonFormatStyle
        Dim TabStripStyle1 As LidorSystems.IntegralUI.Containers.Style.TabStripStyle = New LidorSystems.IntegralUI.Containers.Style.TabStripStyle
        Dim ToolTipStyle1 As LidorSystems.IntegralUI.Controls.Style.ToolTipStyle = New LidorSystems.IntegralUI.Controls.Style.ToolTipStyle
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(BackupSetting))
        Dim ProgressBarColorStyle1 As LidorSystems.IntegralUI.Controls.Style.ProgressBarColorStyle = New LidorSystems.IntegralUI.Controls.Style.ProgressBarColorStyle
        Dim ControlFormatStyle2 As LidorSystems.IntegralUI.Style.ControlFormatStyle = New LidorSystems.IntegralUI.Style.ControlFormatStyle
        Dim ProgressBarColorStyle2 As LidorSystems.IntegralUI.Controls.Style.ProgressBarColorStyle = New LidorSystems.IntegralUI.Controls.Style.ProgressBarColorStyle
        Dim ControlFormatStyle3 As LidorSystems.IntegralUI.Style.ControlFormatStyle = New LidorSystems.IntegralUI.Style.ControlFormatStyle
        Dim ListViewColorStyle1 As LidorSystems.IntegralUI.Lists.Style.ListViewColorStyle = New LidorSystems.IntegralUI.Lists.Style.ListViewColorStyle
        Dim ListViewColumn1 As LidorSystems.IntegralUI.Lists.ListViewColumn = New LidorSystems.IntegralUI.Lists.ListViewColumn
        Dim ListViewColumn2 As LidorSystems.IntegralUI.Lists.ListViewColumn = New LidorSystems.IntegralUI.Lists.ListViewColumn
        Dim ListViewColumn3 As LidorSystems.IntegralUI.Lists.ListViewColumn = New LidorSystems.IntegralUI.Lists.ListViewColumn
        Dim ListViewColumn4 As LidorSystems.IntegralUI.Lists.ListViewColumn = New LidorSystems.IntegralUI.Lists.ListViewColumn
        Dim ListViewColumn5 As LidorSystems.IntegralUI.Lists.ListViewColumn = New LidorSystems.IntegralUI.Lists.ListViewColumn
        Dim ListColumnColorStyle1 As LidorSystems.IntegralUI.Lists.Style.ListColumnColorStyle = New LidorSystems.IntegralUI.Lists.Style.ListColumnColorStyle
        Dim ListColumnColorStyle2 As LidorSystems.IntegralUI.Lists.Style.ListColumnColorStyle = New LidorSystems.IntegralUI.Lists.Style.ListColumnColorStyle
        Dim CheckBoxButtonStyle1 As LidorSystems.IntegralUI.Controls.Style.CheckBoxButtonStyle = New LidorSystems.IntegralUI.Controls.Style.CheckBoxButtonStyle
        Dim CheckBoxButtonStyle2 As LidorSystems.IntegralUI.Controls.Style.CheckBoxButtonStyle = New LidorSystems.IntegralUI.Controls.Style.CheckBoxButtonStyle
        Dim CheckBoxButtonStyle3 As LidorSystems.IntegralUI.Controls.Style.CheckBoxButtonStyle = New LidorSystems.IntegralUI.Controls.Style.CheckBoxButtonStyle
        Dim CheckBoxButtonStyle4 As LidorSystems.IntegralUI.Controls.Style.CheckBoxButtonStyle = New LidorSystems.IntegralUI.Controls.Style.CheckBoxButtonStyle
        Dim CheckBoxButtonStyle5 As LidorSystems.IntegralUI.Controls.Style.CheckBoxButtonStyle = New LidorSystems.IntegralUI.Controls.Style.CheckBoxButtonStyle
        Dim ListItemColorStyle1 As LidorSystems.IntegralUI.Lists.Style.ListItemColorStyle = New LidorSystems.IntegralUI.Lists.Style.ListItemColorStyle
        Dim CheckBoxButtonStyle6 As LidorSystems.IntegralUI.Controls.Style.CheckBoxButtonStyle = New LidorSystems.IntegralUI.Controls.Style.CheckBoxButtonStyle
        Dim ListBoxItem1 As LidorSystems.IntegralUI.Lists.ListBoxItem = New LidorSystems.IntegralUI.Lists.ListBoxItem
        Dim ListBoxItem2 As LidorSystems.IntegralUI.Lists.ListBoxItem = New LidorSystems.IntegralUI.Lists.ListBoxItem
        Dim ListBoxItem3 As LidorSystems.IntegralUI.Lists.ListBoxItem = New LidorSystems.IntegralUI.Lists.ListBoxItem
        Dim ListBoxItem4 As LidorSystems.IntegralUI.Lists.ListBoxItem = New LidorSystems.IntegralUI.Lists.ListBoxItem
        Dim ListBoxItem5 As LidorSystems.IntegralUI.Lists.ListBoxItem = New LidorSystems.IntegralUI.Lists.ListBoxItem
        Dim ListBoxItem6 As LidorSystems.IntegralUI.Lists.ListBoxItem = New LidorSystems.IntegralUI.Lists.ListBoxItem
        Dim ListBoxItem7 As LidorSystems.IntegralUI.Lists.ListBoxItem = New LidorSystems.IntegralUI.Lists.ListBoxItem
        Dim ListItemColorStyle2 As LidorSystems.IntegralUI.Lists.Style.ListItemColorStyle = New LidorSystems.IntegralUI.Lists.Style.ListItemColorStyle
        Me.TabControl_Backup = New LidorSystems.IntegralUI.Containers.TabControl
        Me.TabPage_Status = New LidorSystems.IntegralUI.Containers.TabPage
        Me.Label_W = New System.Windows.Forms.LinkLabel
        Me.Label_TabState_Title = New System.Windows.Forms.Label
        Me.PictureBox_PauseBackup = New System.Windows.Forms.PictureBox
        Me.Label_NowBackupFile = New System.Windows.Forms.Label
        Me.Label_Backup_NowState = New System.Windows.Forms.Label
        Me.Label_NB_PV = New System.Windows.Forms.Label
        Me.Label_NB_BackedUp = New System.Windows.Forms.Label
        Me.ProgressBar_AllBackup = New LidorSystems.IntegralUI.Controls.ProgressBar
        Me.ProgressBar_NowBackup = New LidorSystems.IntegralUI.Controls.ProgressBar
        Me.Label_NowBackupFileSize = New System.Windows.Forms.Label
        Me.Label_AB_BackedUp = New System.Windows.Forms.Label
        Me.Label_AB_PV = New System.Windows.Forms.Label
        Me.Label_AB_BackedUpV = New System.Windows.Forms.Label
        Me.Label_AB_PendingV = New System.Windows.Forms.Label
        Me.Label_AB_Pending = New System.Windows.Forms.Label
        Me.TabPage_BackedUpItems = New LidorSystems.IntegralUI.Containers.TabPage
        Me.Label_TabBackedUpItems_Title = New System.Windows.Forms.Label
        Me.ListView_Rules = New LidorSystems.IntegralUI.Lists.ListView
        Me.Button_Apply1 = New System.Windows.Forms.Button
        Me.Button_AddFile = New System.Windows.Forms.Button
        Me.Button_AddFolder = New System.Windows.Forms.Button
        Me.Label_RulesTitle = New System.Windows.Forms.Label
        Me.TabPage_AdvSetting = New LidorSystems.IntegralUI.Containers.TabPage
        Me.CheckBox_ShowOverlayIcon = New LidorSystems.IntegralUI.Controls.CheckBox
        Me.CheckBox_ShowPop_BackupFinish = New LidorSystems.IntegralUI.Controls.CheckBox
        Me.CheckBox_ShowPop_Schedule = New LidorSystems.IntegralUI.Controls.CheckBox
        Me.CheckBox_ShowPop_NotBackup = New LidorSystems.IntegralUI.Controls.CheckBox
        Me.TrackBar_ShowPop_NotBackup = New System.Windows.Forms.TrackBar
        Me.Label_TabAdvSetting_Title = New System.Windows.Forms.Label
        Me.ListBox_FileType = New LidorSystems.IntegralUI.Lists.ListBox
        Me.Button_Add = New System.Windows.Forms.Button
        Me.TextBox_FileType = New System.Windows.Forms.TextBox
        Me.Label_EnterFileType = New System.Windows.Forms.Label
        Me.Label_FileType = New System.Windows.Forms.Label
        Me.Button_Apply2 = New System.Windows.Forms.Button
        Me.TabPage_Schedule = New LidorSystems.IntegralUI.Containers.TabPage
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label_TabSchedule_Title = New System.Windows.Forms.Label
        Me.Button_Apply3 = New System.Windows.Forms.Button
        Me.ComboBox_To = New System.Windows.Forms.ComboBox
        Me.ComboBox_From = New System.Windows.Forms.ComboBox
        Me.Label_Shcedule_To = New System.Windows.Forms.Label
        Me.Label_Shcedule_From = New System.Windows.Forms.Label
        Me.ListBox_SelectDays = New LidorSystems.IntegralUI.Lists.ListBox
        Me.RadioButton_ScheduleBackup = New System.Windows.Forms.RadioButton
        Me.RadioButton_ContinousBackup = New System.Windows.Forms.RadioButton
        Me.Label_Form_Info = New System.Windows.Forms.Label
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog
        Me.LinkLabel_GoToBackupData = New System.Windows.Forms.LinkLabel
        Me.PictureBox_Title = New System.Windows.Forms.PictureBox
        Me.Button_BuyNow = New System.Windows.Forms.Button
        Me.PictureBox_bottom = New System.Windows.Forms.PictureBox
        CType(Me.TabControl_Backup, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabControl_Backup.SuspendLayout()
        Me.TabPage_Status.SuspendLayout()
        CType(Me.PictureBox_PauseBackup, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ProgressBar_AllBackup, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ProgressBar_NowBackup, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ProgressBar_NowBackup.SuspendLayout()
        Me.TabPage_BackedUpItems.SuspendLayout()
        CType(Me.ListView_Rules, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage_AdvSetting.SuspendLayout()
        CType(Me.CheckBox_ShowOverlayIcon, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.CheckBox_ShowPop_BackupFinish, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.CheckBox_ShowPop_Schedule, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.CheckBox_ShowPop_NotBackup, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TrackBar_ShowPop_NotBackup, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ListBox_FileType, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage_Schedule.SuspendLayout()
        CType(Me.ListBox_SelectDays, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox_Title, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox_bottom, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TabControl_Backup
        '
        ControlColorStyle1.BorderColor = System.Drawing.Color.Black
        Me.TabControl_Backup.ColorStyle = ControlColorStyle1
        Me.TabControl_Backup.Controls.Add(Me.TabPage_Status)
        Me.TabControl_Backup.Cursor = System.Windows.Forms.Cursors.Default
        Me.TabControl_Backup.FadingSpeed = LidorSystems.IntegralUI.FadingSpeed.Faster
        ControlFormatStyle1.BorderCornerRadius = 5
        BorderCornerShape1.BottomLeft = LidorSystems.IntegralUI.Style.CornerShape.Rectangle
        BorderCornerShape1.BottomRight = LidorSystems.IntegralUI.Style.CornerShape.Rectangle
        BorderCornerShape1.TopLeft = LidorSystems.IntegralUI.Style.CornerShape.Rectangle
        BorderCornerShape1.TopRight = LidorSystems.IntegralUI.Style.CornerShape.Rectangle
        ControlFormatStyle1.BorderCornerShape = BorderCornerShape1
        ControlFormatStyle1.BorderLineStyle = LidorSystems.IntegralUI.Style.LineStyle.Solid
        Me.TabControl_Backup.FormatStyle = ControlFormatStyle1
        Me.TabControl_Backup.Location = New System.Drawing.Point(1, 24)
        Me.TabControl_Backup.Margin = New System.Windows.Forms.Padding(0)
        Me.TabControl_Backup.Name = "TabControl_Backup"
        Me.TabControl_Backup.Pages.AddRange(New Object() {Me.TabPage_Status, Me.TabPage_BackedUpItems, Me.TabPage_AdvSetting, Me.TabPage_Schedule})
        Me.TabControl_Backup.ScrollPos = New System.Drawing.Point(0, 0)
        Me.TabControl_Backup.SelectedPage = Me.TabPage_Status
        TabPageColorStyle1.BackColor = System.Drawing.Color.Transparent
        TabPageColorStyle1.BackFadeColor = System.Drawing.Color.FromArgb(CType(CType(188, Byte), Integer), CType(CType(231, Byte), Integer), CType(CType(244, Byte), Integer))
        TabPageColorStyle1.FillStyle = LidorSystems.IntegralUI.Style.FillStyle.Solid
        Me.TabControl_Backup.SelectedPageStyle = TabPageColorStyle1
        Me.TabControl_Backup.ShowDropMarker = False
        Me.TabControl_Backup.ShowToolBar = False
        Me.TabControl_Backup.ShowToolTips = True
        Me.TabControl_Backup.Size = New System.Drawing.Size(643, 396)
        Me.TabControl_Backup.TabIndex = 67
        Me.TabControl_Backup.TabShape = LidorSystems.IntegralUI.Containers.TabShape.Office
        Me.TabControl_Backup.TabSpacing = 0
        Me.TabControl_Backup.TabStop = False
        CommandButtonFormatStyle1.ContentSize = New System.Drawing.Size(0, 0)
        CommandButtonFormatStyle1.Spacing = 0
        CommandButtonFormatStyle1.Visibility = LidorSystems.IntegralUI.Controls.CommandButtonVisibility.Default
        Me.TabControl_Backup.TabStripButtonFormatStyle = CommandButtonFormatStyle1
        Me.TabControl_Backup.TabStripPlacement = LidorSystems.IntegralUI.Containers.TabStripPlacement.Top
        TabStripStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(246, Byte), Integer), CType(CType(253, Byte), Integer))
        TabStripStyle1.BorderColor = System.Drawing.Color.Transparent
        TabStripStyle1.FillStyle = LidorSystems.IntegralUI.Style.FillStyle.Default
        TabStripStyle1.Padding = New System.Windows.Forms.Padding(0)
        Me.TabControl_Backup.TabStripStyle = TabStripStyle1
        ToolTipStyle1.BackFadeColor = System.Drawing.Color.White
        ToolTipStyle1.InitialDelay = 100
        Me.TabControl_Backup.ToolTipStyle = ToolTipStyle1
        '
        'TabPage_Status
        '
        Me.TabPage_Status.Controls.Add(Me.Label_W)
        Me.TabPage_Status.Controls.Add(Me.Label_TabState_Title)
        Me.TabPage_Status.Controls.Add(Me.PictureBox_PauseBackup)
        Me.TabPage_Status.Controls.Add(Me.Label_NowBackupFile)
        Me.TabPage_Status.Controls.Add(Me.Label_Backup_NowState)
        Me.TabPage_Status.Controls.Add(Me.Label_NB_PV)
        Me.TabPage_Status.Controls.Add(Me.Label_NB_BackedUp)
        Me.TabPage_Status.Controls.Add(Me.ProgressBar_AllBackup)
        Me.TabPage_Status.Controls.Add(Me.ProgressBar_NowBackup)
        Me.TabPage_Status.Controls.Add(Me.Label_AB_BackedUp)
        Me.TabPage_Status.Controls.Add(Me.Label_AB_PV)
        Me.TabPage_Status.Controls.Add(Me.Label_AB_BackedUpV)
        Me.TabPage_Status.Controls.Add(Me.Label_AB_PendingV)
        Me.TabPage_Status.Controls.Add(Me.Label_AB_Pending)
        Me.TabPage_Status.Image = My.Resources.Resources.status_tab
        Me.TabPage_Status.Location = New System.Drawing.Point(91, 2)
        Me.TabPage_Status.Margin = New System.Windows.Forms.Padding(0)
        Me.TabPage_Status.Name = "TabPage_Status"
        Me.TabPage_Status.SelectedImage = My.Resources.Resources.status_tab
        Me.TabPage_Status.Size = New System.Drawing.Size(551, 392)
        Me.TabPage_Status.TabIndex = 0
        Me.TabPage_Status.TextBounds = CType(resources.GetObject("TabPage_Status.TextBounds"), System.Drawing.RectangleF)
        Me.TabPage_Status.TextSize = New System.Drawing.SizeF(0.0!, 0.0!)
        Me.TabPage_Status.ToolTip = "Status"
        Me.TabPage_Status.UseParentButtons = False
        Me.TabPage_Status.WordWrap = False
        '
        'Label_W
        '
        Me.Label_W.Location = New System.Drawing.Point(20, 233)
        Me.Label_W.Name = "Label_W"
        Me.Label_W.Size = New System.Drawing.Size(511, 149)
        Me.Label_W.TabIndex = 27
        '
        'Label_TabState_Title
        '
        Me.Label_TabState_Title.AutoSize = True
        Me.Label_TabState_Title.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.Label_TabState_Title.Location = New System.Drawing.Point(11, 10)
        Me.Label_TabState_Title.Name = "Label_TabState_Title"
        Me.Label_TabState_Title.Size = New System.Drawing.Size(67, 27)
        Me.Label_TabState_Title.TabIndex = 25
        Me.Label_TabState_Title.Text = "State"
        '
        'PictureBox_PauseBackup
        '
        Me.PictureBox_PauseBackup.Image = My.Resources.Resources.Button_Green_Pause
        Me.PictureBox_PauseBackup.Location = New System.Drawing.Point(481, 132)
        Me.PictureBox_PauseBackup.Name = "PictureBox_PauseBackup"
        Me.PictureBox_PauseBackup.Size = New System.Drawing.Size(50, 50)
        Me.PictureBox_PauseBackup.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox_PauseBackup.TabIndex = 24
        Me.PictureBox_PauseBackup.TabStop = False
        '
        'Label_NowBackupFile
        '
        Me.Label_NowBackupFile.Font = New System.Drawing.Font("新細明體", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.Label_NowBackupFile.Location = New System.Drawing.Point(27, 161)
        Me.Label_NowBackupFile.Name = "Label_NowBackupFile"
        Me.Label_NowBackupFile.Size = New System.Drawing.Size(448, 27)
        Me.Label_NowBackupFile.TabIndex = 23
        Me.Label_NowBackupFile.Text = "XXXXXXXXXXXX.JPG"
        '
        'Label_Backup_NowState
        '
        Me.Label_Backup_NowState.Font = New System.Drawing.Font("新細明體", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.Label_Backup_NowState.Location = New System.Drawing.Point(20, 192)
        Me.Label_Backup_NowState.Name = "Label_Backup_NowState"
        Me.Label_Backup_NowState.Size = New System.Drawing.Size(511, 32)
        Me.Label_Backup_NowState.TabIndex = 22
        Me.Label_Backup_NowState.Text = "Estimated time for backup: 2days"
        '
        'Label_NB_PV
        '
        Me.Label_NB_PV.AutoSize = True
        Me.Label_NB_PV.Location = New System.Drawing.Point(437, 121)
        Me.Label_NB_PV.Name = "Label_NB_PV"
        Me.Label_NB_PV.Size = New System.Drawing.Size(35, 12)
        Me.Label_NB_PV.TabIndex = 21
        Me.Label_NB_PV.Text = "100 %"
        '
        'Label_NB_BackedUp
        '
        Me.Label_NB_BackedUp.AutoSize = True
        Me.Label_NB_BackedUp.Font = New System.Drawing.Font("新細明體", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.Label_NB_BackedUp.Location = New System.Drawing.Point(27, 142)
        Me.Label_NB_BackedUp.Name = "Label_NB_BackedUp"
        Me.Label_NB_BackedUp.Size = New System.Drawing.Size(95, 12)
        Me.Label_NB_BackedUp.TabIndex = 20
        Me.Label_NB_BackedUp.Text = "Now backed up:"
        '
        'ProgressBar_AllBackup
        '
        ProgressBarColorStyle1.BorderColor = System.Drawing.Color.FromArgb(CType(CType(204, Byte), Integer), CType(CType(204, Byte), Integer), CType(CType(204, Byte), Integer))
        ProgressBarColorStyle1.ProgressColor = System.Drawing.Color.FromArgb(CType(CType(144, Byte), Integer), CType(CType(197, Byte), Integer), CType(CType(62, Byte), Integer))
        ProgressBarColorStyle1.ProgressFadeColor = System.Drawing.Color.FromArgb(CType(CType(144, Byte), Integer), CType(CType(197, Byte), Integer), CType(CType(62, Byte), Integer))
        Me.ProgressBar_AllBackup.ColorStyle = ProgressBarColorStyle1
        ControlFormatStyle2.BorderCornerRadius = 5
        Me.ProgressBar_AllBackup.FormatStyle = ControlFormatStyle2
        Me.ProgressBar_AllBackup.Location = New System.Drawing.Point(16, 52)
        Me.ProgressBar_AllBackup.Name = "ProgressBar_AllBackup"
        Me.ProgressBar_AllBackup.Size = New System.Drawing.Size(415, 25)
        Me.ProgressBar_AllBackup.TabIndex = 13
        Me.ProgressBar_AllBackup.Value = 100
        Me.ProgressBar_AllBackup.VisualStyle = LidorSystems.IntegralUI.Style.VisualStyle.Default
        '
        'ProgressBar_NowBackup
        '
        ProgressBarColorStyle2.BorderColor = System.Drawing.Color.FromArgb(CType(CType(204, Byte), Integer), CType(CType(204, Byte), Integer), CType(CType(204, Byte), Integer))
        ProgressBarColorStyle2.ProgressColor = System.Drawing.Color.FromArgb(CType(CType(144, Byte), Integer), CType(CType(197, Byte), Integer), CType(CType(62, Byte), Integer))
        ProgressBarColorStyle2.ProgressFadeColor = System.Drawing.Color.FromArgb(CType(CType(144, Byte), Integer), CType(CType(197, Byte), Integer), CType(CType(62, Byte), Integer))
        Me.ProgressBar_NowBackup.ColorStyle = ProgressBarColorStyle2
        Me.ProgressBar_NowBackup.Controls.Add(Me.Label_NowBackupFileSize)
        ControlFormatStyle3.BorderCornerRadius = 5
        Me.ProgressBar_NowBackup.FormatStyle = ControlFormatStyle3
        Me.ProgressBar_NowBackup.Location = New System.Drawing.Point(16, 114)
        Me.ProgressBar_NowBackup.Name = "ProgressBar_NowBackup"
        Me.ProgressBar_NowBackup.Size = New System.Drawing.Size(415, 25)
        Me.ProgressBar_NowBackup.TabIndex = 19
        Me.ProgressBar_NowBackup.Value = 100
        Me.ProgressBar_NowBackup.VisualStyle = LidorSystems.IntegralUI.Style.VisualStyle.Default
        '
        'Label_NowBackupFileSize
        '
        Me.Label_NowBackupFileSize.Location = New System.Drawing.Point(6, 7)
        Me.Label_NowBackupFileSize.Name = "Label_NowBackupFileSize"
        Me.Label_NowBackupFileSize.Size = New System.Drawing.Size(403, 14)
        Me.Label_NowBackupFileSize.TabIndex = 27
        Me.Label_NowBackupFileSize.Text = "11MB / 15MB"
        Me.Label_NowBackupFileSize.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label_AB_BackedUp
        '
        Me.Label_AB_BackedUp.AutoSize = True
        Me.Label_AB_BackedUp.Font = New System.Drawing.Font("新細明體", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.Label_AB_BackedUp.Location = New System.Drawing.Point(17, 80)
        Me.Label_AB_BackedUp.Name = "Label_AB_BackedUp"
        Me.Label_AB_BackedUp.Size = New System.Drawing.Size(68, 12)
        Me.Label_AB_BackedUp.TabIndex = 14
        Me.Label_AB_BackedUp.Text = "Backed up:"
        '
        'Label_AB_PV
        '
        Me.Label_AB_PV.AutoSize = True
        Me.Label_AB_PV.Location = New System.Drawing.Point(437, 59)
        Me.Label_AB_PV.Name = "Label_AB_PV"
        Me.Label_AB_PV.Size = New System.Drawing.Size(35, 12)
        Me.Label_AB_PV.TabIndex = 18
        Me.Label_AB_PV.Text = "100 %"
        '
        'Label_AB_BackedUpV
        '
        Me.Label_AB_BackedUpV.AutoSize = True
        Me.Label_AB_BackedUpV.Location = New System.Drawing.Point(334, 80)
        Me.Label_AB_BackedUpV.Name = "Label_AB_BackedUpV"
        Me.Label_AB_BackedUpV.Size = New System.Drawing.Size(96, 12)
        Me.Label_AB_BackedUpV.TabIndex = 15
        Me.Label_AB_BackedUpV.Text = "1,234 files (1.5GB)"
        '
        'Label_AB_PendingV
        '
        Me.Label_AB_PendingV.AutoSize = True
        Me.Label_AB_PendingV.Location = New System.Drawing.Point(334, 95)
        Me.Label_AB_PendingV.Name = "Label_AB_PendingV"
        Me.Label_AB_PendingV.Size = New System.Drawing.Size(96, 12)
        Me.Label_AB_PendingV.TabIndex = 17
        Me.Label_AB_PendingV.Text = "2,345 files (5.1GB)"
        '
        'Label_AB_Pending
        '
        Me.Label_AB_Pending.AutoSize = True
        Me.Label_AB_Pending.Font = New System.Drawing.Font("新細明體", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.Label_AB_Pending.Location = New System.Drawing.Point(17, 95)
        Me.Label_AB_Pending.Name = "Label_AB_Pending"
        Me.Label_AB_Pending.Size = New System.Drawing.Size(54, 12)
        Me.Label_AB_Pending.TabIndex = 16
        Me.Label_AB_Pending.Text = "Pending:"
        '
        'TabPage_BackedUpItems
        '
        Me.TabPage_BackedUpItems.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.TabPage_BackedUpItems.Controls.Add(Me.Label_TabBackedUpItems_Title)
        Me.TabPage_BackedUpItems.Controls.Add(Me.ListView_Rules)
        Me.TabPage_BackedUpItems.Controls.Add(Me.Button_Apply1)
        Me.TabPage_BackedUpItems.Controls.Add(Me.Button_AddFile)
        Me.TabPage_BackedUpItems.Controls.Add(Me.Button_AddFolder)
        Me.TabPage_BackedUpItems.Controls.Add(Me.Label_RulesTitle)
        Me.TabPage_BackedUpItems.Image = My.Resources.Resources.backedupitems_tab
        Me.TabPage_BackedUpItems.Location = New System.Drawing.Point(0, 0)
        Me.TabPage_BackedUpItems.Margin = New System.Windows.Forms.Padding(0)
        Me.TabPage_BackedUpItems.Name = "TabPage_BackedUpItems"
        Me.TabPage_BackedUpItems.SelectedImage = My.Resources.Resources.backedupitems_tab
        Me.TabPage_BackedUpItems.Size = New System.Drawing.Size(0, 0)
        Me.TabPage_BackedUpItems.TabIndex = 0
        Me.TabPage_BackedUpItems.TextBounds = CType(resources.GetObject("TabPage_BackedUpItems.TextBounds"), System.Drawing.RectangleF)
        Me.TabPage_BackedUpItems.TextSize = New System.Drawing.SizeF(0.0!, 0.0!)
        Me.TabPage_BackedUpItems.ToolTip = "Backed Up Items"
        Me.TabPage_BackedUpItems.UseParentButtons = False
        Me.TabPage_BackedUpItems.WordWrap = False
        '
        'Label_TabBackedUpItems_Title
        '
        Me.Label_TabBackedUpItems_Title.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.Label_TabBackedUpItems_Title.Location = New System.Drawing.Point(10, 10)
        Me.Label_TabBackedUpItems_Title.Name = "Label_TabBackedUpItems_Title"
        Me.Label_TabBackedUpItems_Title.Size = New System.Drawing.Size(530, 61)
        Me.Label_TabBackedUpItems_Title.TabIndex = 26
        Me.Label_TabBackedUpItems_Title.Text = "Backed up items"
        '
        'ListView_Rules
        '
        ListViewColorStyle1.BorderColor = System.Drawing.Color.FromArgb(CType(CType(204, Byte), Integer), CType(CType(204, Byte), Integer), CType(CType(204, Byte), Integer))
        ListViewColorStyle1.FixedBorderColor = System.Drawing.Color.FromArgb(CType(CType(204, Byte), Integer), CType(CType(204, Byte), Integer), CType(CType(204, Byte), Integer))
        Me.ListView_Rules.ColorStyle = ListViewColorStyle1
        ListViewColumn1.ContentType = LidorSystems.IntegralUI.Lists.ColumnContentType.Image
        ListViewColumn1.Width = 28
        ListViewColumn2.HeaderText = "Backed up rules"
        ListViewColumn2.Width = 254
        ListViewColumn3.HeaderText = "Backed up size"
        ListViewColumn3.Width = 105
        ListViewColumn4.HeaderText = "Total size"
        ListViewColumn4.Width = 102
        ListViewColumn5.ContentType = LidorSystems.IntegralUI.Lists.ColumnContentType.Image
        ListViewColumn5.Width = 24
        Me.ListView_Rules.Columns.AddRange(New Object() {ListViewColumn1, ListViewColumn2, ListViewColumn3, ListViewColumn4, ListViewColumn5})
        Me.ListView_Rules.ContentPanel.BackColor = System.Drawing.Color.Transparent
        Me.ListView_Rules.ContentPanel.Location = New System.Drawing.Point(3, 3)
        Me.ListView_Rules.ContentPanel.Name = ""
        Me.ListView_Rules.ContentPanel.Size = New System.Drawing.Size(516, 175)
        Me.ListView_Rules.ContentPanel.TabIndex = 3
        Me.ListView_Rules.ContentPanel.TabStop = False
        Me.ListView_Rules.Cursor = System.Windows.Forms.Cursors.Default
        Me.ListView_Rules.Footer = False
        Me.ListView_Rules.Location = New System.Drawing.Point(18, 119)
        Me.ListView_Rules.Name = "ListView_Rules"
        ListColumnColorStyle1.HeaderColor = System.Drawing.Color.FromArgb(CType(CType(227, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(235, Byte), Integer))
        ListColumnColorStyle1.HeaderFadeColor = System.Drawing.Color.FromArgb(CType(CType(227, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(235, Byte), Integer))
        ListColumnColorStyle1.HeaderTextColor = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(51, Byte), Integer), CType(CType(51, Byte), Integer))
        Me.ListView_Rules.NormalColumnStyle = ListColumnColorStyle1
        ListColumnColorStyle2.HeaderColor = System.Drawing.Color.FromArgb(CType(CType(227, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(235, Byte), Integer))
        ListColumnColorStyle2.HeaderFadeColor = System.Drawing.Color.FromArgb(CType(CType(227, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(235, Byte), Integer))
        ListColumnColorStyle2.HeaderTextColor = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(51, Byte), Integer), CType(CType(51, Byte), Integer))
        Me.ListView_Rules.SelectedColumnStyle = ListColumnColorStyle2
        Me.ListView_Rules.Size = New System.Drawing.Size(522, 181)
        Me.ListView_Rules.TabIndex = 18
        '
        'Button_Apply1
        '
        Me.Button_Apply1.Location = New System.Drawing.Point(405, 359)
        Me.Button_Apply1.Name = "Button_Apply1"
        Me.Button_Apply1.Size = New System.Drawing.Size(142, 26)
        Me.Button_Apply1.TabIndex = 16
        Me.Button_Apply1.Text = "Apply"
        Me.Button_Apply1.UseVisualStyleBackColor = True
        '
        'Button_AddFile
        '
        Me.Button_AddFile.BackColor = System.Drawing.Color.Transparent
        Me.Button_AddFile.Location = New System.Drawing.Point(223, 303)
        Me.Button_AddFile.Name = "Button_AddFile"
        Me.Button_AddFile.Size = New System.Drawing.Size(200, 26)
        Me.Button_AddFile.TabIndex = 15
        Me.Button_AddFile.Text = "Add file"
        Me.Button_AddFile.UseVisualStyleBackColor = False
        '
        'Button_AddFolder
        '
        Me.Button_AddFolder.Location = New System.Drawing.Point(17, 303)
        Me.Button_AddFolder.Name = "Button_AddFolder"
        Me.Button_AddFolder.Size = New System.Drawing.Size(200, 26)
        Me.Button_AddFolder.TabIndex = 14
        Me.Button_AddFolder.Text = "Add folder"
        Me.Button_AddFolder.UseVisualStyleBackColor = True
        '
        'Label_RulesTitle
        '
        Me.Label_RulesTitle.Font = New System.Drawing.Font("新細明體", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.Label_RulesTitle.Location = New System.Drawing.Point(16, 74)
        Me.Label_RulesTitle.Name = "Label_RulesTitle"
        Me.Label_RulesTitle.Size = New System.Drawing.Size(524, 41)
        Me.Label_RulesTitle.TabIndex = 13
        Me.Label_RulesTitle.Text = "Rules you have set to back up"
        '
        'TabPage_AdvSetting
        '
        Me.TabPage_AdvSetting.Controls.Add(Me.CheckBox_ShowOverlayIcon)
        Me.TabPage_AdvSetting.Controls.Add(Me.CheckBox_ShowPop_BackupFinish)
        Me.TabPage_AdvSetting.Controls.Add(Me.CheckBox_ShowPop_Schedule)
        Me.TabPage_AdvSetting.Controls.Add(Me.CheckBox_ShowPop_NotBackup)
        Me.TabPage_AdvSetting.Controls.Add(Me.TrackBar_ShowPop_NotBackup)
        Me.TabPage_AdvSetting.Controls.Add(Me.Label_TabAdvSetting_Title)
        Me.TabPage_AdvSetting.Controls.Add(Me.ListBox_FileType)
        Me.TabPage_AdvSetting.Controls.Add(Me.Button_Add)
        Me.TabPage_AdvSetting.Controls.Add(Me.TextBox_FileType)
        Me.TabPage_AdvSetting.Controls.Add(Me.Label_EnterFileType)
        Me.TabPage_AdvSetting.Controls.Add(Me.Label_FileType)
        Me.TabPage_AdvSetting.Controls.Add(Me.Button_Apply2)
        Me.TabPage_AdvSetting.Image = My.Resources.Resources.advancedsetting_tab
        Me.TabPage_AdvSetting.Location = New System.Drawing.Point(0, 0)
        Me.TabPage_AdvSetting.Margin = New System.Windows.Forms.Padding(0)
        Me.TabPage_AdvSetting.Name = "TabPage_AdvSetting"
        Me.TabPage_AdvSetting.SelectedImage = My.Resources.Resources.advancedsetting_tab
        Me.TabPage_AdvSetting.Size = New System.Drawing.Size(0, 0)
        Me.TabPage_AdvSetting.TabIndex = 0
        Me.TabPage_AdvSetting.TextBounds = CType(resources.GetObject("TabPage_AdvSetting.TextBounds"), System.Drawing.RectangleF)
        Me.TabPage_AdvSetting.TextSize = New System.Drawing.SizeF(0.0!, 0.0!)
        Me.TabPage_AdvSetting.ToolTip = "Advanced setting"
        Me.TabPage_AdvSetting.UseParentButtons = False
        Me.TabPage_AdvSetting.WordWrap = False
        '
        'CheckBox_ShowOverlayIcon
        '
        CheckBoxButtonStyle1.ButtonSize = New System.Drawing.Size(18, 18)
        Me.CheckBox_ShowOverlayIcon.CheckButtonStyle = CheckBoxButtonStyle1
        Me.CheckBox_ShowOverlayIcon.Location = New System.Drawing.Point(9, 44)
        Me.CheckBox_ShowOverlayIcon.Name = "CheckBox_ShowOverlayIcon"
        Me.CheckBox_ShowOverlayIcon.Size = New System.Drawing.Size(538, 35)
        Me.CheckBox_ShowOverlayIcon.TabIndex = 32
        Me.CheckBox_ShowOverlayIcon.Text = "Show colored status dots on my files and folders"
        '
        'CheckBox_ShowPop_BackupFinish
        '
        CheckBoxButtonStyle2.ButtonSize = New System.Drawing.Size(18, 18)
        Me.CheckBox_ShowPop_BackupFinish.CheckButtonStyle = CheckBoxButtonStyle2
        Me.CheckBox_ShowPop_BackupFinish.Location = New System.Drawing.Point(9, 84)
        Me.CheckBox_ShowPop_BackupFinish.Name = "CheckBox_ShowPop_BackupFinish"
        Me.CheckBox_ShowPop_BackupFinish.Size = New System.Drawing.Size(538, 35)
        Me.CheckBox_ShowPop_BackupFinish.TabIndex = 31
        Me.CheckBox_ShowPop_BackupFinish.Text = "Show pop up notification when every time when items have finish backed up"
        '
        'CheckBox_ShowPop_Schedule
        '
        CheckBoxButtonStyle3.ButtonSize = New System.Drawing.Size(18, 18)
        Me.CheckBox_ShowPop_Schedule.CheckButtonStyle = CheckBoxButtonStyle3
        Me.CheckBox_ShowPop_Schedule.Location = New System.Drawing.Point(9, 125)
        Me.CheckBox_ShowPop_Schedule.Name = "CheckBox_ShowPop_Schedule"
        Me.CheckBox_ShowPop_Schedule.Size = New System.Drawing.Size(537, 34)
        Me.CheckBox_ShowPop_Schedule.TabIndex = 30
        Me.CheckBox_ShowPop_Schedule.Text = "Note me when starting and finishing backup schedule"
        '
        'CheckBox_ShowPop_NotBackup
        '
        CheckBoxButtonStyle4.ButtonSize = New System.Drawing.Size(18, 18)
        Me.CheckBox_ShowPop_NotBackup.CheckButtonStyle = CheckBoxButtonStyle4
        Me.CheckBox_ShowPop_NotBackup.Location = New System.Drawing.Point(9, 166)
        Me.CheckBox_ShowPop_NotBackup.Name = "CheckBox_ShowPop_NotBackup"
        Me.CheckBox_ShowPop_NotBackup.Size = New System.Drawing.Size(538, 34)
        Me.CheckBox_ShowPop_NotBackup.TabIndex = 29
        Me.CheckBox_ShowPop_NotBackup.Text = "Alert me when backup hasn't happen in 7 days"
        '
        'TrackBar_ShowPop_NotBackup
        '
        Me.TrackBar_ShowPop_NotBackup.AutoSize = False
        Me.TrackBar_ShowPop_NotBackup.BackColor = System.Drawing.Color.FromArgb(CType(CType(227, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.TrackBar_ShowPop_NotBackup.LargeChange = 1
        Me.TrackBar_ShowPop_NotBackup.Location = New System.Drawing.Point(39, 203)
        Me.TrackBar_ShowPop_NotBackup.Maximum = 14
        Me.TrackBar_ShowPop_NotBackup.Minimum = 1
        Me.TrackBar_ShowPop_NotBackup.Name = "TrackBar_ShowPop_NotBackup"
        Me.TrackBar_ShowPop_NotBackup.Size = New System.Drawing.Size(507, 18)
        Me.TrackBar_ShowPop_NotBackup.TabIndex = 28
        Me.TrackBar_ShowPop_NotBackup.Value = 7
        '
        'Label_TabAdvSetting_Title
        '
        Me.Label_TabAdvSetting_Title.AutoSize = True
        Me.Label_TabAdvSetting_Title.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.Label_TabAdvSetting_Title.Location = New System.Drawing.Point(10, 10)
        Me.Label_TabAdvSetting_Title.Name = "Label_TabAdvSetting_Title"
        Me.Label_TabAdvSetting_Title.Size = New System.Drawing.Size(206, 27)
        Me.Label_TabAdvSetting_Title.TabIndex = 27
        Me.Label_TabAdvSetting_Title.Text = "Advanced setting"
        '
        'ListBox_FileType
        '
        Me.ListBox_FileType.CheckBoxes = True
        CheckBoxButtonStyle5.ButtonSize = New System.Drawing.Size(18, 18)
        Me.ListBox_FileType.CheckBoxStyle = CheckBoxButtonStyle5
        Me.ListBox_FileType.ContentPanel.BackColor = System.Drawing.Color.Transparent
        Me.ListBox_FileType.ContentPanel.Location = New System.Drawing.Point(3, 3)
        Me.ListBox_FileType.ContentPanel.Name = ""
        Me.ListBox_FileType.ContentPanel.Size = New System.Drawing.Size(171, 88)
        Me.ListBox_FileType.ContentPanel.TabIndex = 3
        Me.ListBox_FileType.ContentPanel.TabStop = False
        Me.ListBox_FileType.Cursor = System.Windows.Forms.Cursors.Default
        Me.ListBox_FileType.Location = New System.Drawing.Point(13, 256)
        Me.ListBox_FileType.Name = "ListBox_FileType"
        ListItemColorStyle1.BackFadeColor = System.Drawing.Color.Transparent
        ListItemColorStyle1.BorderColor = System.Drawing.Color.Transparent
        Me.ListBox_FileType.SelectedItemStyle = ListItemColorStyle1
        Me.ListBox_FileType.Size = New System.Drawing.Size(177, 94)
        Me.ListBox_FileType.TabIndex = 22
        '
        'Button_Add
        '
        Me.Button_Add.Location = New System.Drawing.Point(265, 258)
        Me.Button_Add.Name = "Button_Add"
        Me.Button_Add.Size = New System.Drawing.Size(103, 26)
        Me.Button_Add.TabIndex = 21
        Me.Button_Add.Text = "Add"
        Me.Button_Add.UseVisualStyleBackColor = True
        '
        'TextBox_FileType
        '
        Me.TextBox_FileType.Location = New System.Drawing.Point(195, 260)
        Me.TextBox_FileType.Name = "TextBox_FileType"
        Me.TextBox_FileType.Size = New System.Drawing.Size(68, 22)
        Me.TextBox_FileType.TabIndex = 20
        '
        'Label_EnterFileType
        '
        Me.Label_EnterFileType.Location = New System.Drawing.Point(194, 288)
        Me.Label_EnterFileType.Name = "Label_EnterFileType"
        Me.Label_EnterFileType.Size = New System.Drawing.Size(353, 62)
        Me.Label_EnterFileType.TabIndex = 19
        Me.Label_EnterFileType.Text = "Enter the file types you wish to exclude (The file extension, such as:. Jpg): "
        '
        'Label_FileType
        '
        Me.Label_FileType.Location = New System.Drawing.Point(13, 228)
        Me.Label_FileType.Name = "Label_FileType"
        Me.Label_FileType.Size = New System.Drawing.Size(533, 27)
        Me.Label_FileType.TabIndex = 18
        Me.Label_FileType.Text = "File types you have already excluded for backup"
        '
        'Button_Apply2
        '
        Me.Button_Apply2.Location = New System.Drawing.Point(405, 359)
        Me.Button_Apply2.Name = "Button_Apply2"
        Me.Button_Apply2.Size = New System.Drawing.Size(142, 26)
        Me.Button_Apply2.TabIndex = 17
        Me.Button_Apply2.Text = "Apply"
        Me.Button_Apply2.UseVisualStyleBackColor = True
        '
        'TabPage_Schedule
        '
        Me.TabPage_Schedule.Controls.Add(Me.Label1)
        Me.TabPage_Schedule.Controls.Add(Me.Label_TabSchedule_Title)
        Me.TabPage_Schedule.Controls.Add(Me.Button_Apply3)
        Me.TabPage_Schedule.Controls.Add(Me.ComboBox_To)
        Me.TabPage_Schedule.Controls.Add(Me.ComboBox_From)
        Me.TabPage_Schedule.Controls.Add(Me.Label_Shcedule_To)
        Me.TabPage_Schedule.Controls.Add(Me.Label_Shcedule_From)
        Me.TabPage_Schedule.Controls.Add(Me.ListBox_SelectDays)
        Me.TabPage_Schedule.Controls.Add(Me.RadioButton_ScheduleBackup)
        Me.TabPage_Schedule.Controls.Add(Me.RadioButton_ContinousBackup)
        Me.TabPage_Schedule.Cursor = System.Windows.Forms.Cursors.Default
        Me.TabPage_Schedule.Image = My.Resources.Resources.schedule_tab
        Me.TabPage_Schedule.Location = New System.Drawing.Point(0, 0)
        Me.TabPage_Schedule.Margin = New System.Windows.Forms.Padding(0)
        Me.TabPage_Schedule.Name = "TabPage_Schedule"
        Me.TabPage_Schedule.SelectedImage = My.Resources.Resources.schedule_tab
        Me.TabPage_Schedule.Size = New System.Drawing.Size(0, 0)
        Me.TabPage_Schedule.TabIndex = 0
        Me.TabPage_Schedule.TextBounds = CType(resources.GetObject("TabPage_Schedule.TextBounds"), System.Drawing.RectangleF)
        Me.TabPage_Schedule.TextSize = New System.Drawing.SizeF(0.0!, 0.0!)
        Me.TabPage_Schedule.ToolTip = "Schedule"
        Me.TabPage_Schedule.UseParentButtons = False
        Me.TabPage_Schedule.WordWrap = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(317, 244)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(29, 12)
        Me.Label1.TabIndex = 30
        Me.Label1.Text = "Hr(s)"
        '
        'Label_TabSchedule_Title
        '
        Me.Label_TabSchedule_Title.AutoSize = True
        Me.Label_TabSchedule_Title.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.Label_TabSchedule_Title.Location = New System.Drawing.Point(10, 10)
        Me.Label_TabSchedule_Title.Name = "Label_TabSchedule_Title"
        Me.Label_TabSchedule_Title.Size = New System.Drawing.Size(113, 27)
        Me.Label_TabSchedule_Title.TabIndex = 29
        Me.Label_TabSchedule_Title.Text = "Schedule"
        '
        'Button_Apply3
        '
        Me.Button_Apply3.Location = New System.Drawing.Point(405, 359)
        Me.Button_Apply3.Name = "Button_Apply3"
        Me.Button_Apply3.Size = New System.Drawing.Size(142, 26)
        Me.Button_Apply3.TabIndex = 28
        Me.Button_Apply3.Text = "Apply"
        Me.Button_Apply3.UseVisualStyleBackColor = True
        '
        'ComboBox_To
        '
        Me.ComboBox_To.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.ComboBox_To.FormattingEnabled = True
        Me.ComboBox_To.Items.AddRange(New Object() {"01", "02", "03", "04", "05", "06", "07", "08", "09", "10", "11", "12", "13", "14", "15", "16", "17", "18", "19", "20", "21", "22", "23", "24"})
        Me.ComboBox_To.Location = New System.Drawing.Point(249, 233)
        Me.ComboBox_To.Name = "ComboBox_To"
        Me.ComboBox_To.Size = New System.Drawing.Size(61, 24)
        Me.ComboBox_To.TabIndex = 27
        Me.ComboBox_To.Text = "24"
        '
        'ComboBox_From
        '
        Me.ComboBox_From.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.ComboBox_From.Items.AddRange(New Object() {"00:00", "01:00", "02:00", "03:00", "04:00", "05:00", "06:00", "07:00", "08:00", "09:00", "10:00", "11:00", "12:00", "13:00", "14:00", "15:00", "16:00", "17:00", "18:00", "19:00", "20:00", "21:00", "22:00", "23:00"})
        Me.ComboBox_From.Location = New System.Drawing.Point(249, 180)
        Me.ComboBox_From.Name = "ComboBox_From"
        Me.ComboBox_From.Size = New System.Drawing.Size(62, 24)
        Me.ComboBox_From.TabIndex = 26
        Me.ComboBox_From.Text = "00:00"
        '
        'Label_Shcedule_To
        '
        Me.Label_Shcedule_To.Location = New System.Drawing.Point(247, 211)
        Me.Label_Shcedule_To.Name = "Label_Shcedule_To"
        Me.Label_Shcedule_To.Size = New System.Drawing.Size(300, 18)
        Me.Label_Shcedule_To.TabIndex = 25
        Me.Label_Shcedule_To.Text = "Hours"
        '
        'Label_Shcedule_From
        '
        Me.Label_Shcedule_From.Location = New System.Drawing.Point(247, 149)
        Me.Label_Shcedule_From.Name = "Label_Shcedule_From"
        Me.Label_Shcedule_From.Size = New System.Drawing.Size(300, 28)
        Me.Label_Shcedule_From.TabIndex = 24
        Me.Label_Shcedule_From.Text = "From"
        '
        'ListBox_SelectDays
        '
        Me.ListBox_SelectDays.CheckBoxes = True
        CheckBoxButtonStyle6.ButtonSize = New System.Drawing.Size(18, 18)
        Me.ListBox_SelectDays.CheckBoxStyle = CheckBoxButtonStyle6
        Me.ListBox_SelectDays.ContentPanel.BackColor = System.Drawing.Color.Transparent
        Me.ListBox_SelectDays.ContentPanel.Location = New System.Drawing.Point(3, 3)
        Me.ListBox_SelectDays.ContentPanel.Name = ""
        Me.ListBox_SelectDays.ContentPanel.Size = New System.Drawing.Size(170, 167)
        Me.ListBox_SelectDays.ContentPanel.TabIndex = 3
        Me.ListBox_SelectDays.ContentPanel.TabStop = False
        Me.ListBox_SelectDays.Cursor = System.Windows.Forms.Cursors.Default
        ListBoxItem1.Checked = True
        ListBoxItem1.CheckState = System.Windows.Forms.CheckState.Checked
        ListBoxItem1.Text = "Monday"
        ListBoxItem2.Checked = True
        ListBoxItem2.CheckState = System.Windows.Forms.CheckState.Checked
        ListBoxItem2.Text = "Tuesday"
        ListBoxItem3.Checked = True
        ListBoxItem3.CheckState = System.Windows.Forms.CheckState.Checked
        ListBoxItem3.Text = "Wednesday"
        ListBoxItem4.Checked = True
        ListBoxItem4.CheckState = System.Windows.Forms.CheckState.Checked
        ListBoxItem4.Selected = True
        ListBoxItem4.Text = "Thursday"
        ListBoxItem5.Checked = True
        ListBoxItem5.CheckState = System.Windows.Forms.CheckState.Checked
        ListBoxItem5.Text = "Friday"
        ListBoxItem6.Checked = True
        ListBoxItem6.CheckState = System.Windows.Forms.CheckState.Checked
        ListBoxItem6.Text = "Saturday"
        ListBoxItem7.Checked = True
        ListBoxItem7.CheckState = System.Windows.Forms.CheckState.Checked
        ListBoxItem7.Text = "Sunday"
        Me.ListBox_SelectDays.Items.AddRange(New Object() {ListBoxItem1, ListBoxItem2, ListBoxItem3, ListBoxItem4, ListBoxItem5, ListBoxItem6, ListBoxItem7})
        Me.ListBox_SelectDays.Location = New System.Drawing.Point(41, 144)
        Me.ListBox_SelectDays.Name = "ListBox_SelectDays"
        Me.ListBox_SelectDays.Scrollable = False
        ListItemColorStyle2.BackColor = System.Drawing.Color.Transparent
        ListItemColorStyle2.BorderColor = System.Drawing.Color.Transparent
        Me.ListBox_SelectDays.SelectedItemStyle = ListItemColorStyle2
        Me.ListBox_SelectDays.Size = New System.Drawing.Size(176, 173)
        Me.ListBox_SelectDays.TabIndex = 23
        '
        'RadioButton_ScheduleBackup
        '
        Me.RadioButton_ScheduleBackup.Location = New System.Drawing.Point(22, 103)
        Me.RadioButton_ScheduleBackup.Name = "RadioButton_ScheduleBackup"
        Me.RadioButton_ScheduleBackup.Size = New System.Drawing.Size(525, 40)
        Me.RadioButton_ScheduleBackup.TabIndex = 1
        Me.RadioButton_ScheduleBackup.Text = "Schedule backup"
        Me.RadioButton_ScheduleBackup.UseVisualStyleBackColor = True
        '
        'RadioButton_ContinousBackup
        '
        Me.RadioButton_ContinousBackup.Checked = True
        Me.RadioButton_ContinousBackup.Location = New System.Drawing.Point(22, 55)
        Me.RadioButton_ContinousBackup.Name = "RadioButton_ContinousBackup"
        Me.RadioButton_ContinousBackup.Size = New System.Drawing.Size(525, 40)
        Me.RadioButton_ContinousBackup.TabIndex = 0
        Me.RadioButton_ContinousBackup.TabStop = True
        Me.RadioButton_ContinousBackup.Text = "Continuous backup (Recommended)"
        Me.RadioButton_ContinousBackup.UseVisualStyleBackColor = True
        '
        'Label_Form_Info
        '
        Me.Label_Form_Info.BackColor = System.Drawing.Color.Transparent
        Me.Label_Form_Info.Location = New System.Drawing.Point(616, 425)
        Me.Label_Form_Info.Name = "Label_Form_Info"
        Me.Label_Form_Info.Size = New System.Drawing.Size(23, 20)
        Me.Label_Form_Info.TabIndex = 11
        Me.Label_Form_Info.Text = "Backup used: 19 GB       Account remaining: 1 GB"
        Me.Label_Form_Info.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Label_Form_Info.Visible = False
        '
        'FolderBrowserDialog1
        '
        Me.FolderBrowserDialog1.Description = "Add folder"
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.Title = "Add file"
        '
        'LinkLabel_GoToBackupData
        '
        Me.LinkLabel_GoToBackupData.Location = New System.Drawing.Point(3, 422)
        Me.LinkLabel_GoToBackupData.Name = "LinkLabel_GoToBackupData"
        Me.LinkLabel_GoToBackupData.Size = New System.Drawing.Size(640, 25)
        Me.LinkLabel_GoToBackupData.TabIndex = 70
        Me.LinkLabel_GoToBackupData.TabStop = True
        Me.LinkLabel_GoToBackupData.Text = "Where can I access my backed-up data?"
        Me.LinkLabel_GoToBackupData.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'PictureBox_Title
        '
        Me.PictureBox_Title.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox_Title.BackgroundImage = My.Resources.Resources.panel_bg
        Me.PictureBox_Title.Location = New System.Drawing.Point(0, 0)
        Me.PictureBox_Title.Name = "PictureBox_Title"
        Me.PictureBox_Title.Size = New System.Drawing.Size(644, 25)
        Me.PictureBox_Title.TabIndex = 71
        Me.PictureBox_Title.TabStop = False
        '
        'Button_BuyNow
        '
        Me.Button_BuyNow.Image = My.Resources.Resources.cart
        Me.Button_BuyNow.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Button_BuyNow.Location = New System.Drawing.Point(640, 419)
        Me.Button_BuyNow.Name = "Button_BuyNow"
        Me.Button_BuyNow.Size = New System.Drawing.Size(159, 30)
        Me.Button_BuyNow.TabIndex = 3
        Me.Button_BuyNow.Text = "Buy Now"
        Me.Button_BuyNow.UseVisualStyleBackColor = True
        '
        'PictureBox_bottom
        '
        Me.PictureBox_bottom.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox_bottom.BackgroundImage = My.Resources.Resources.panel_bottom
        Me.PictureBox_bottom.Location = New System.Drawing.Point(0, 420)
        Me.PictureBox_bottom.Name = "PictureBox_bottom"
        Me.PictureBox_bottom.Size = New System.Drawing.Size(644, 30)
        Me.PictureBox_bottom.TabIndex = 72
        Me.PictureBox_bottom.TabStop = False
        '
        'BackupSetting
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(188, Byte), Integer), CType(CType(231, Byte), Integer), CType(CType(244, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(644, 450)
        Me.Controls.Add(Me.LinkLabel_GoToBackupData)
        Me.Controls.Add(Me.PictureBox_bottom)
        Me.Controls.Add(Me.PictureBox_Title)
        Me.Controls.Add(Me.Label_Form_Info)
        Me.Controls.Add(Me.Button_BuyNow)
        Me.Controls.Add(Me.TabControl_Backup)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "BackupSetting"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Backup"
        CType(Me.TabControl_Backup, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabControl_Backup.ResumeLayout(False)
        Me.TabPage_Status.ResumeLayout(False)
        Me.TabPage_Status.PerformLayout()
        CType(Me.PictureBox_PauseBackup, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ProgressBar_AllBackup, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ProgressBar_NowBackup, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ProgressBar_NowBackup.ResumeLayout(False)
        Me.TabPage_BackedUpItems.ResumeLayout(False)
        CType(Me.ListView_Rules, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage_AdvSetting.ResumeLayout(False)
        Me.TabPage_AdvSetting.PerformLayout()
        CType(Me.CheckBox_ShowOverlayIcon, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CheckBox_ShowPop_BackupFinish, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CheckBox_ShowPop_Schedule, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CheckBox_ShowPop_NotBackup, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TrackBar_ShowPop_NotBackup, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ListBox_FileType, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage_Schedule.ResumeLayout(False)
        Me.TabPage_Schedule.PerformLayout()
        CType(Me.ListBox_SelectDays, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox_Title, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox_bottom, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MySyncFolderSetting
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
        Dim ControlFormatStyle1 As LidorSystems.IntegralUI.Style.ControlFormatStyle = New LidorSystems.IntegralUI.Style.ControlFormatStyle
        Dim CornerShape1 As LidorSystems.IntegralUI.Style.BorderCornerShape = New LidorSystems.IntegralUI.Style.BorderCornerShape
        Dim ListColumnColorStyle1 As LidorSystems.IntegralUI.Lists.Style.ListColumnColorStyle = New LidorSystems.IntegralUI.Lists.Style.ListColumnColorStyle
        Dim ListColumnColorStyle2 As LidorSystems.IntegralUI.Lists.Style.ListColumnColorStyle = New LidorSystems.IntegralUI.Lists.Style.ListColumnColorStyle
        Dim ListViewColorStyle1 As LidorSystems.IntegralUI.Lists.Style.ListViewColorStyle = New LidorSystems.IntegralUI.Lists.Style.ListViewColorStyle
        Dim ListViewColumn5 As LidorSystems.IntegralUI.Lists.ListViewColumn = New LidorSystems.IntegralUI.Lists.ListViewColumn
        Dim ListViewColumn6 As LidorSystems.IntegralUI.Lists.ListViewColumn = New LidorSystems.IntegralUI.Lists.ListViewColumn
        Dim ListViewColumn7 As LidorSystems.IntegralUI.Lists.ListViewColumn = New LidorSystems.IntegralUI.Lists.ListViewColumn
        Dim ProgressBarColorStyle1 As LidorSystems.IntegralUI.Controls.Style.ProgressBarColorStyle = New LidorSystems.IntegralUI.Controls.Style.ProgressBarColorStyle
        Dim CheckBoxButtonStyle1 As LidorSystems.IntegralUI.Controls.Style.CheckBoxButtonStyle = New LidorSystems.IntegralUI.Controls.Style.CheckBoxButtonStyle
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MySyncFolderSetting))
        Dim TabPageColorStyle1 As LidorSystems.IntegralUI.Containers.Style.TabPageColorStyle = New LidorSystems.IntegralUI.Containers.Style.TabPageColorStyle
        Dim CommandButtonFormatStyle1 As LidorSystems.IntegralUI.Controls.Style.CommandButtonFormatStyle = New LidorSystems.IntegralUI.Controls.Style.CommandButtonFormatStyle
        Dim TabStripStyle1 As LidorSystems.IntegralUI.Containers.Style.TabStripStyle = New LidorSystems.IntegralUI.Containers.Style.TabStripStyle
        Dim ToolTipStyle1 As LidorSystems.IntegralUI.Controls.Style.ToolTipStyle = New LidorSystems.IntegralUI.Controls.Style.ToolTipStyle
        Dim ControlFormatStyle2 As LidorSystems.IntegralUI.Style.ControlFormatStyle = New LidorSystems.IntegralUI.Style.ControlFormatStyle
        Dim CheckBoxButtonStyle2 As LidorSystems.IntegralUI.Controls.Style.CheckBoxButtonStyle = New LidorSystems.IntegralUI.Controls.Style.CheckBoxButtonStyle
        Dim CheckBoxButtonStyle3 As LidorSystems.IntegralUI.Controls.Style.CheckBoxButtonStyle = New LidorSystems.IntegralUI.Controls.Style.CheckBoxButtonStyle
        Dim CheckBoxButtonStyle4 As LidorSystems.IntegralUI.Controls.Style.CheckBoxButtonStyle = New LidorSystems.IntegralUI.Controls.Style.CheckBoxButtonStyle
        Me.TabControl_MySyncFolder = New LidorSystems.IntegralUI.Containers.TabControl
        Me.TabPage_Status = New LidorSystems.IntegralUI.Containers.TabPage
        Me.PictureBox_SyncNow = New System.Windows.Forms.PictureBox
        Me.ListView_LastSyncFile = New LidorSystems.IntegralUI.Lists.ListView
        Me.Label_TabState_Title = New System.Windows.Forms.Label
        Me.Label_SyncNowFileName = New System.Windows.Forms.Label
        Me.Label_NowSync_PV = New System.Windows.Forms.Label
        Me.Label_SyncNowFileNameL = New System.Windows.Forms.Label
        Me.ProgressBar_NowSync = New LidorSystems.IntegralUI.Controls.ProgressBar
        Me.TabPage_AdvSetting = New LidorSystems.IntegralUI.Containers.TabPage
        Me.CheckBox_CreateShortcut = New LidorSystems.IntegralUI.Controls.CheckBox
        Me.CheckBox_ShowPop = New LidorSystems.IntegralUI.Controls.CheckBox
        Me.CheckBox_ShowOverlayIcon = New LidorSystems.IntegralUI.Controls.CheckBox
        Me.CheckBox_AutoSync = New LidorSystems.IntegralUI.Controls.CheckBox
        Me.Label_TabAdvSetting_Title = New System.Windows.Forms.Label
        Me.Button_Apply1 = New System.Windows.Forms.Button
        Me.TabPage_MySyncFolderPath = New LidorSystems.IntegralUI.Containers.TabPage
        Me.Button_Apply2 = New System.Windows.Forms.Button
        Me.Label_SetMySyncFolderW = New System.Windows.Forms.Label
        Me.Label_Note = New System.Windows.Forms.Label
        Me.Button_Browse = New System.Windows.Forms.Button
        Me.TextBox_MySyncFolderPath = New System.Windows.Forms.TextBox
        Me.Label_SetMySyncFolderPath = New System.Windows.Forms.Label
        Me.Label_TabMySyncFolderPath_Title = New System.Windows.Forms.Label
        Me.Label_Form_Info = New System.Windows.Forms.Label
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog
        Me.PictureBox_bottom = New System.Windows.Forms.PictureBox
        Me.PictureBox_Title = New System.Windows.Forms.PictureBox
        Me.Button_BuyNow = New System.Windows.Forms.Button
        Me.LinkLabel_ProblemFiles = New System.Windows.Forms.LinkLabel
        CType(Me.TabControl_MySyncFolder, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabControl_MySyncFolder.SuspendLayout()
        Me.TabPage_Status.SuspendLayout()
        CType(Me.PictureBox_SyncNow, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ListView_LastSyncFile, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ProgressBar_NowSync, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage_AdvSetting.SuspendLayout()
        CType(Me.CheckBox_CreateShortcut, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.CheckBox_ShowPop, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.CheckBox_ShowOverlayIcon, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.CheckBox_AutoSync, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage_MySyncFolderPath.SuspendLayout()
        CType(Me.PictureBox_bottom, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox_Title, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TabControl_MySyncFolder
        '
        Me.TabControl_MySyncFolder.Controls.Add(Me.TabPage_Status)
        Me.TabControl_MySyncFolder.Cursor = System.Windows.Forms.Cursors.Default
        Me.TabControl_MySyncFolder.FadingSpeed = LidorSystems.IntegralUI.FadingSpeed.Medium
        CornerShape1.BottomLeft = LidorSystems.IntegralUI.Style.CornerShape.Sharp
        CornerShape1.BottomRight = LidorSystems.IntegralUI.Style.CornerShape.Sharp
        CornerShape1.TopLeft = LidorSystems.IntegralUI.Style.CornerShape.Sharp
        CornerShape1.TopRight = LidorSystems.IntegralUI.Style.CornerShape.Sharp
        ControlFormatStyle1.BorderCornerShape = CornerShape1
        ControlFormatStyle1.BorderLineStyle = LidorSystems.IntegralUI.Style.LineStyle.None
        Me.TabControl_MySyncFolder.FormatStyle = ControlFormatStyle1
        Me.TabControl_MySyncFolder.Location = New System.Drawing.Point(1, 24)
        Me.TabControl_MySyncFolder.Margin = New System.Windows.Forms.Padding(0)
        Me.TabControl_MySyncFolder.Name = "TabControl_MySyncFolder"
        Me.TabControl_MySyncFolder.Pages.AddRange(New Object() {Me.TabPage_Status, Me.TabPage_AdvSetting, Me.TabPage_MySyncFolderPath})
        Me.TabControl_MySyncFolder.ScrollPos = New System.Drawing.Point(0, 0)
        Me.TabControl_MySyncFolder.SelectedPage = Me.TabPage_Status
        TabPageColorStyle1.BackColor = System.Drawing.Color.Transparent
        TabPageColorStyle1.BackFadeColor = System.Drawing.Color.FromArgb(CType(CType(188, Byte), Integer), CType(CType(231, Byte), Integer), CType(CType(244, Byte), Integer))
        TabPageColorStyle1.FillStyle = LidorSystems.IntegralUI.Style.FillStyle.LinearGradient
        Me.TabControl_MySyncFolder.SelectedPageStyle = TabPageColorStyle1
        Me.TabControl_MySyncFolder.ShowDropMarker = False
        Me.TabControl_MySyncFolder.ShowToolBar = False
        Me.TabControl_MySyncFolder.ShowToolTips = True
        Me.TabControl_MySyncFolder.Size = New System.Drawing.Size(647, 396)
        Me.TabControl_MySyncFolder.TabIndex = 67
        Me.TabControl_MySyncFolder.TabShape = LidorSystems.IntegralUI.Containers.TabShape.Rectangular
        Me.TabControl_MySyncFolder.TabSpacing = 0
        Me.TabControl_MySyncFolder.TabStop = False
        CommandButtonFormatStyle1.ContentSize = New System.Drawing.Size(0, 0)
        CommandButtonFormatStyle1.Spacing = 0
        CommandButtonFormatStyle1.Visibility = LidorSystems.IntegralUI.Controls.CommandButtonVisibility.Visible
        Me.TabControl_MySyncFolder.TabStripButtonFormatStyle = CommandButtonFormatStyle1
        Me.TabControl_MySyncFolder.TabStripPlacement = LidorSystems.IntegralUI.Containers.TabStripPlacement.Top
        TabStripStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(246, Byte), Integer), CType(CType(253, Byte), Integer))
        TabStripStyle1.FillStyle = LidorSystems.IntegralUI.Style.FillStyle.Solid
        TabStripStyle1.Padding = New System.Windows.Forms.Padding(0)
        Me.TabControl_MySyncFolder.TabStripStyle = TabStripStyle1
        ToolTipStyle1.BackFadeColor = System.Drawing.Color.White
        ToolTipStyle1.InitialDelay = 100
        Me.TabControl_MySyncFolder.ToolTipStyle = ToolTipStyle1
        '
        'TabPage_Status
        '
        Me.TabPage_Status.Controls.Add(Me.LinkLabel_ProblemFiles)
        Me.TabPage_Status.Controls.Add(Me.PictureBox_SyncNow)
        Me.TabPage_Status.Controls.Add(Me.ListView_LastSyncFile)
        Me.TabPage_Status.Controls.Add(Me.Label_TabState_Title)
        Me.TabPage_Status.Controls.Add(Me.Label_SyncNowFileName)
        Me.TabPage_Status.Controls.Add(Me.Label_NowSync_PV)
        Me.TabPage_Status.Controls.Add(Me.Label_SyncNowFileNameL)
        Me.TabPage_Status.Controls.Add(Me.ProgressBar_NowSync)
        Me.TabPage_Status.Image = CType(resources.GetObject("TabPage_Status.Image"), System.Drawing.Image)
        Me.TabPage_Status.Location = New System.Drawing.Point(91, 2)
        Me.TabPage_Status.Margin = New System.Windows.Forms.Padding(0)
        Me.TabPage_Status.Name = "TabPage_Status"
        Me.TabPage_Status.SelectedImage = CType(resources.GetObject("TabPage_Status.SelectedImage"), System.Drawing.Image)
        Me.TabPage_Status.Size = New System.Drawing.Size(555, 392)
        Me.TabPage_Status.TabIndex = 0
        Me.TabPage_Status.TextBounds = CType(resources.GetObject("TabPage_Status.TextBounds"), System.Drawing.RectangleF)
        Me.TabPage_Status.TextSize = New System.Drawing.SizeF(0.0!, 0.0!)
        Me.TabPage_Status.ToolTip = "Status"
        Me.TabPage_Status.UseParentButtons = False
        Me.TabPage_Status.WordWrap = False
        '
        'PictureBox_SyncNow
        '
        Me.PictureBox_SyncNow.Image = My.Resources.Resources.ButtonSyncNow
        Me.PictureBox_SyncNow.Location = New System.Drawing.Point(417, 293)
        Me.PictureBox_SyncNow.Name = "PictureBox_SyncNow"
        Me.PictureBox_SyncNow.Size = New System.Drawing.Size(89, 91)
        Me.PictureBox_SyncNow.TabIndex = 28
        Me.PictureBox_SyncNow.TabStop = False
        '
        'ListView_LastSyncFile
        '
        ListViewColorStyle1.BorderColor = System.Drawing.Color.FromArgb(CType(CType(204, Byte), Integer), CType(CType(204, Byte), Integer), CType(CType(204, Byte), Integer))
        ListViewColorStyle1.FixedBorderColor = System.Drawing.Color.FromArgb(CType(CType(204, Byte), Integer), CType(CType(204, Byte), Integer), CType(CType(204, Byte), Integer))
        Me.ListView_LastSyncFile.ColorStyle = ListViewColorStyle1
        ListViewColumn5.HeaderText = "Recently changed files"
        ListViewColumn5.Width = 246
        ListViewColumn6.HeaderText = "Date / Time"
        ListViewColumn6.Width = 105
        ListViewColumn7.HeaderText = "Device from"
        ListViewColumn7.Width = 102
        Me.ListView_LastSyncFile.Columns.AddRange(New Object() {ListViewColumn5, ListViewColumn6, ListViewColumn7})
        Me.ListView_LastSyncFile.ContentPanel.BackColor = System.Drawing.Color.Transparent
        Me.ListView_LastSyncFile.ContentPanel.Location = New System.Drawing.Point(3, 3)
        Me.ListView_LastSyncFile.ContentPanel.Name = ""
        Me.ListView_LastSyncFile.ContentPanel.Size = New System.Drawing.Size(456, 142)
        Me.ListView_LastSyncFile.ContentPanel.TabIndex = 3
        Me.ListView_LastSyncFile.ContentPanel.TabStop = False
        Me.ListView_LastSyncFile.Cursor = System.Windows.Forms.Cursors.Default
        Me.ListView_LastSyncFile.Footer = False
        Me.ListView_LastSyncFile.Location = New System.Drawing.Point(42, 139)
        Me.ListView_LastSyncFile.Name = "ListView_LastSyncFile"
        ListColumnColorStyle1.HeaderColor = System.Drawing.Color.FromArgb(CType(CType(227, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(235, Byte), Integer))
        ListColumnColorStyle1.HeaderFadeColor = System.Drawing.Color.FromArgb(CType(CType(227, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(235, Byte), Integer))
        ListColumnColorStyle1.HeaderTextColor = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(51, Byte), Integer), CType(CType(51, Byte), Integer))
        Me.ListView_LastSyncFile.NormalColumnStyle = ListColumnColorStyle1
        ListColumnColorStyle2.HeaderColor = System.Drawing.Color.FromArgb(CType(CType(227, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(235, Byte), Integer))
        ListColumnColorStyle2.HeaderFadeColor = System.Drawing.Color.FromArgb(CType(CType(227, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(235, Byte), Integer))
        ListColumnColorStyle2.HeaderTextColor = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(51, Byte), Integer), CType(CType(51, Byte), Integer))
        Me.ListView_LastSyncFile.SelectedColumnStyle = ListColumnColorStyle2
        Me.ListView_LastSyncFile.Size = New System.Drawing.Size(462, 148)
        Me.ListView_LastSyncFile.TabIndex = 27
        '
        'Label_TabState_Title
        '
        Me.Label_TabState_Title.AutoSize = True
        Me.Label_TabState_Title.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.Label_TabState_Title.Location = New System.Drawing.Point(11, 10)
        Me.Label_TabState_Title.Name = "Label_TabState_Title"
        Me.Label_TabState_Title.Size = New System.Drawing.Size(67, 27)
        Me.Label_TabState_Title.TabIndex = 26
        Me.Label_TabState_Title.Text = "State"
        '
        'Label_SyncNowFileName
        '
        Me.Label_SyncNowFileName.Font = New System.Drawing.Font("新細明體", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.Label_SyncNowFileName.Location = New System.Drawing.Point(54, 91)
        Me.Label_SyncNowFileName.Name = "Label_SyncNowFileName"
        Me.Label_SyncNowFileName.Size = New System.Drawing.Size(493, 45)
        Me.Label_SyncNowFileName.TabIndex = 24
        Me.Label_SyncNowFileName.Text = "XXXXXXXX.JPG"
        '
        'Label_NowSync_PV
        '
        Me.Label_NowSync_PV.AutoSize = True
        Me.Label_NowSync_PV.Location = New System.Drawing.Point(477, 52)
        Me.Label_NowSync_PV.Name = "Label_NowSync_PV"
        Me.Label_NowSync_PV.Size = New System.Drawing.Size(29, 12)
        Me.Label_NowSync_PV.TabIndex = 21
        Me.Label_NowSync_PV.Text = "40 %"
        '
        'Label_SyncNowFileNameL
        '
        Me.Label_SyncNowFileNameL.AutoSize = True
        Me.Label_SyncNowFileNameL.Font = New System.Drawing.Font("新細明體", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.Label_SyncNowFileNameL.Location = New System.Drawing.Point(54, 73)
        Me.Label_SyncNowFileNameL.Name = "Label_SyncNowFileNameL"
        Me.Label_SyncNowFileNameL.Size = New System.Drawing.Size(268, 12)
        Me.Label_SyncNowFileNameL.TabIndex = 20
        Me.Label_SyncNowFileNameL.Text = "Now Syncing to cloud (or syncing from cloud)"
        '
        'ProgressBar_NowSync
        '
        ProgressBarColorStyle1.BorderColor = System.Drawing.Color.FromArgb(CType(CType(204, Byte), Integer), CType(CType(204, Byte), Integer), CType(CType(204, Byte), Integer))
        ProgressBarColorStyle1.ProgressColor = System.Drawing.Color.FromArgb(CType(CType(144, Byte), Integer), CType(CType(197, Byte), Integer), CType(CType(62, Byte), Integer))
        ProgressBarColorStyle1.ProgressFadeColor = System.Drawing.Color.FromArgb(CType(CType(144, Byte), Integer), CType(CType(197, Byte), Integer), CType(CType(62, Byte), Integer))
        Me.ProgressBar_NowSync.ColorStyle = ProgressBarColorStyle1
        ControlFormatStyle2.BorderCornerRadius = 5
        Me.ProgressBar_NowSync.FormatStyle = ControlFormatStyle2
        Me.ProgressBar_NowSync.Location = New System.Drawing.Point(43, 45)
        Me.ProgressBar_NowSync.Name = "ProgressBar_NowSync"
        Me.ProgressBar_NowSync.Size = New System.Drawing.Size(427, 25)
        Me.ProgressBar_NowSync.TabIndex = 19
        Me.ProgressBar_NowSync.Value = 40
        Me.ProgressBar_NowSync.VisualStyle = LidorSystems.IntegralUI.Style.VisualStyle.Glass
        '
        'TabPage_AdvSetting
        '
        Me.TabPage_AdvSetting.Controls.Add(Me.CheckBox_CreateShortcut)
        Me.TabPage_AdvSetting.Controls.Add(Me.CheckBox_ShowPop)
        Me.TabPage_AdvSetting.Controls.Add(Me.CheckBox_ShowOverlayIcon)
        Me.TabPage_AdvSetting.Controls.Add(Me.CheckBox_AutoSync)
        Me.TabPage_AdvSetting.Controls.Add(Me.Label_TabAdvSetting_Title)
        Me.TabPage_AdvSetting.Controls.Add(Me.Button_Apply1)
        Me.TabPage_AdvSetting.Image = CType(resources.GetObject("TabPage_AdvSetting.Image"), System.Drawing.Image)
        Me.TabPage_AdvSetting.Location = New System.Drawing.Point(0, 0)
        Me.TabPage_AdvSetting.Margin = New System.Windows.Forms.Padding(0)
        Me.TabPage_AdvSetting.Name = "TabPage_AdvSetting"
        Me.TabPage_AdvSetting.SelectedImage = CType(resources.GetObject("TabPage_AdvSetting.SelectedImage"), System.Drawing.Image)
        Me.TabPage_AdvSetting.Size = New System.Drawing.Size(0, 0)
        Me.TabPage_AdvSetting.TabIndex = 0
        Me.TabPage_AdvSetting.TextBounds = CType(resources.GetObject("TabPage_AdvSetting.TextBounds"), System.Drawing.RectangleF)
        Me.TabPage_AdvSetting.TextSize = New System.Drawing.SizeF(0.0!, 0.0!)
        Me.TabPage_AdvSetting.ToolTip = "Advanced setting"
        Me.TabPage_AdvSetting.UseParentButtons = False
        Me.TabPage_AdvSetting.WordWrap = False
        '
        'CheckBox_CreateShortcut
        '
        CheckBoxButtonStyle1.ButtonSize = New System.Drawing.Size(18, 18)
        Me.CheckBox_CreateShortcut.CheckButtonStyle = CheckBoxButtonStyle1
        Me.CheckBox_CreateShortcut.Location = New System.Drawing.Point(12, 226)
        Me.CheckBox_CreateShortcut.Name = "CheckBox_CreateShortcut"
        Me.CheckBox_CreateShortcut.Size = New System.Drawing.Size(535, 48)
        Me.CheckBox_CreateShortcut.TabIndex = 36
        Me.CheckBox_CreateShortcut.Text = "Create shortcut on my Desktop"
        '
        'CheckBox_ShowPop
        '
        CheckBoxButtonStyle2.ButtonSize = New System.Drawing.Size(18, 18)
        Me.CheckBox_ShowPop.CheckButtonStyle = CheckBoxButtonStyle2
        Me.CheckBox_ShowPop.Location = New System.Drawing.Point(12, 171)
        Me.CheckBox_ShowPop.Name = "CheckBox_ShowPop"
        Me.CheckBox_ShowPop.Size = New System.Drawing.Size(535, 48)
        Me.CheckBox_ShowPop.TabIndex = 35
        Me.CheckBox_ShowPop.Text = "Show pop up notification every time when items been synced"
        '
        'CheckBox_ShowOverlayIcon
        '
        CheckBoxButtonStyle3.ButtonSize = New System.Drawing.Size(18, 18)
        Me.CheckBox_ShowOverlayIcon.CheckButtonStyle = CheckBoxButtonStyle3
        Me.CheckBox_ShowOverlayIcon.Location = New System.Drawing.Point(12, 116)
        Me.CheckBox_ShowOverlayIcon.Name = "CheckBox_ShowOverlayIcon"
        Me.CheckBox_ShowOverlayIcon.Size = New System.Drawing.Size(534, 48)
        Me.CheckBox_ShowOverlayIcon.TabIndex = 34
        Me.CheckBox_ShowOverlayIcon.Text = "Show colored status dots on my files and folders"
        '
        'CheckBox_AutoSync
        '
        CheckBoxButtonStyle4.ButtonSize = New System.Drawing.Size(18, 18)
        Me.CheckBox_AutoSync.CheckButtonStyle = CheckBoxButtonStyle4
        Me.CheckBox_AutoSync.Location = New System.Drawing.Point(12, 61)
        Me.CheckBox_AutoSync.Name = "CheckBox_AutoSync"
        Me.CheckBox_AutoSync.Size = New System.Drawing.Size(535, 48)
        Me.CheckBox_AutoSync.TabIndex = 33
        Me.CheckBox_AutoSync.Text = "Sync folder automatically (Recommended)"
        '
        'Label_TabAdvSetting_Title
        '
        Me.Label_TabAdvSetting_Title.AutoSize = True
        Me.Label_TabAdvSetting_Title.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.Label_TabAdvSetting_Title.Location = New System.Drawing.Point(10, 11)
        Me.Label_TabAdvSetting_Title.Name = "Label_TabAdvSetting_Title"
        Me.Label_TabAdvSetting_Title.Size = New System.Drawing.Size(206, 27)
        Me.Label_TabAdvSetting_Title.TabIndex = 30
        Me.Label_TabAdvSetting_Title.Text = "Advanced setting"
        '
        'Button_Apply1
        '
        Me.Button_Apply1.Location = New System.Drawing.Point(404, 358)
        Me.Button_Apply1.Name = "Button_Apply1"
        Me.Button_Apply1.Size = New System.Drawing.Size(142, 26)
        Me.Button_Apply1.TabIndex = 17
        Me.Button_Apply1.Text = "Apply"
        Me.Button_Apply1.UseVisualStyleBackColor = True
        '
        'TabPage_MySyncFolderPath
        '
        Me.TabPage_MySyncFolderPath.Controls.Add(Me.Button_Apply2)
        Me.TabPage_MySyncFolderPath.Controls.Add(Me.Label_SetMySyncFolderW)
        Me.TabPage_MySyncFolderPath.Controls.Add(Me.Label_Note)
        Me.TabPage_MySyncFolderPath.Controls.Add(Me.Button_Browse)
        Me.TabPage_MySyncFolderPath.Controls.Add(Me.TextBox_MySyncFolderPath)
        Me.TabPage_MySyncFolderPath.Controls.Add(Me.Label_SetMySyncFolderPath)
        Me.TabPage_MySyncFolderPath.Controls.Add(Me.Label_TabMySyncFolderPath_Title)
        Me.TabPage_MySyncFolderPath.Image = My.Resources.Resources.directory_setting_tab
        Me.TabPage_MySyncFolderPath.Location = New System.Drawing.Point(0, 0)
        Me.TabPage_MySyncFolderPath.Name = "TabPage_MySyncFolderPath"
        Me.TabPage_MySyncFolderPath.SelectedImage = My.Resources.Resources.directory_setting_tab
        Me.TabPage_MySyncFolderPath.Size = New System.Drawing.Size(0, 0)
        Me.TabPage_MySyncFolderPath.TabIndex = 0
        Me.TabPage_MySyncFolderPath.TextBounds = CType(resources.GetObject("TabPage_MySyncFolderPath.TextBounds"), System.Drawing.RectangleF)
        Me.TabPage_MySyncFolderPath.TextSize = New System.Drawing.SizeF(0.0!, 0.0!)
        Me.TabPage_MySyncFolderPath.ToolTip = "Directory setting"
        '
        'Button_Apply2
        '
        Me.Button_Apply2.Location = New System.Drawing.Point(404, 358)
        Me.Button_Apply2.Name = "Button_Apply2"
        Me.Button_Apply2.Size = New System.Drawing.Size(142, 26)
        Me.Button_Apply2.TabIndex = 35
        Me.Button_Apply2.Text = "Apply"
        Me.Button_Apply2.UseVisualStyleBackColor = True
        '
        'Label_SetMySyncFolderW
        '
        Me.Label_SetMySyncFolderW.Location = New System.Drawing.Point(13, 150)
        Me.Label_SetMySyncFolderW.Name = "Label_SetMySyncFolderW"
        Me.Label_SetMySyncFolderW.Size = New System.Drawing.Size(492, 108)
        Me.Label_SetMySyncFolderW.TabIndex = 34
        Me.Label_SetMySyncFolderW.Text = "relocating MySyncFolder requires ALL items complete syncing to web server. It wil" & _
            "l takes a while to completion. "
        '
        'Label_Note
        '
        Me.Label_Note.AutoSize = True
        Me.Label_Note.ForeColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.Label_Note.Location = New System.Drawing.Point(13, 129)
        Me.Label_Note.Name = "Label_Note"
        Me.Label_Note.Size = New System.Drawing.Size(38, 12)
        Me.Label_Note.TabIndex = 33
        Me.Label_Note.Text = "NOTE:"
        '
        'Button_Browse
        '
        Me.Button_Browse.Location = New System.Drawing.Point(428, 77)
        Me.Button_Browse.Name = "Button_Browse"
        Me.Button_Browse.Size = New System.Drawing.Size(106, 23)
        Me.Button_Browse.TabIndex = 32
        Me.Button_Browse.Text = "Browse"
        Me.Button_Browse.UseVisualStyleBackColor = True
        '
        'TextBox_MySyncFolderPath
        '
        Me.TextBox_MySyncFolderPath.Location = New System.Drawing.Point(15, 78)
        Me.TextBox_MySyncFolderPath.Name = "TextBox_MySyncFolderPath"
        Me.TextBox_MySyncFolderPath.ReadOnly = True
        Me.TextBox_MySyncFolderPath.Size = New System.Drawing.Size(410, 22)
        Me.TextBox_MySyncFolderPath.TabIndex = 31
        '
        'Label_SetMySyncFolderPath
        '
        Me.Label_SetMySyncFolderPath.AutoSize = True
        Me.Label_SetMySyncFolderPath.Location = New System.Drawing.Point(13, 61)
        Me.Label_SetMySyncFolderPath.Name = "Label_SetMySyncFolderPath"
        Me.Label_SetMySyncFolderPath.Size = New System.Drawing.Size(143, 12)
        Me.Label_SetMySyncFolderPath.TabIndex = 30
        Me.Label_SetMySyncFolderPath.Text = "Set MySyncFolder location in"
        '
        'Label_TabMySyncFolderPath_Title
        '
        Me.Label_TabMySyncFolderPath_Title.AutoSize = True
        Me.Label_TabMySyncFolderPath_Title.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.Label_TabMySyncFolderPath_Title.Location = New System.Drawing.Point(10, 10)
        Me.Label_TabMySyncFolderPath_Title.Name = "Label_TabMySyncFolderPath_Title"
        Me.Label_TabMySyncFolderPath_Title.Size = New System.Drawing.Size(200, 27)
        Me.Label_TabMySyncFolderPath_Title.TabIndex = 29
        Me.Label_TabMySyncFolderPath_Title.Text = "Directory setting"
        '
        'Label_Form_Info
        '
        Me.Label_Form_Info.BackColor = System.Drawing.Color.Transparent
        Me.Label_Form_Info.Location = New System.Drawing.Point(6, 425)
        Me.Label_Form_Info.Name = "Label_Form_Info"
        Me.Label_Form_Info.Size = New System.Drawing.Size(633, 20)
        Me.Label_Form_Info.TabIndex = 11
        Me.Label_Form_Info.Text = "Backup used: 19 GB       Account remaining: 1 GB"
        Me.Label_Form_Info.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Label_Form_Info.Visible = False
        '
        'PictureBox_bottom
        '
        Me.PictureBox_bottom.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox_bottom.BackgroundImage = My.Resources.Resources.panel_bottom
        Me.PictureBox_bottom.Location = New System.Drawing.Point(0, 420)
        Me.PictureBox_bottom.Name = "PictureBox_bottom"
        Me.PictureBox_bottom.Size = New System.Drawing.Size(648, 30)
        Me.PictureBox_bottom.TabIndex = 73
        Me.PictureBox_bottom.TabStop = False
        '
        'PictureBox_Title
        '
        Me.PictureBox_Title.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox_Title.BackgroundImage = My.Resources.Resources.panel_bg
        Me.PictureBox_Title.Location = New System.Drawing.Point(0, 0)
        Me.PictureBox_Title.Name = "PictureBox_Title"
        Me.PictureBox_Title.Size = New System.Drawing.Size(648, 25)
        Me.PictureBox_Title.TabIndex = 68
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
        'LinkLabel_ProblemFiles
        '
        Me.LinkLabel_ProblemFiles.ForeColor = System.Drawing.Color.FromArgb(CType(CType(108, Byte), Integer), CType(CType(108, Byte), Integer), CType(CType(108, Byte), Integer))
        Me.LinkLabel_ProblemFiles.LinkColor = System.Drawing.Color.FromArgb(CType(CType(178, Byte), Integer), CType(CType(77, Byte), Integer), CType(CType(82, Byte), Integer))
        Me.LinkLabel_ProblemFiles.Location = New System.Drawing.Point(45, 296)
        Me.LinkLabel_ProblemFiles.Name = "LinkLabel_ProblemFiles"
        Me.LinkLabel_ProblemFiles.Size = New System.Drawing.Size(343, 91)
        Me.LinkLabel_ProblemFiles.TabIndex = 74
        Me.LinkLabel_ProblemFiles.TabStop = True
        Me.LinkLabel_ProblemFiles.Text = "您在2011/10/25 11:00執行檔案同步。目前尚有1234檔案無法成功同步。點擊並查看。"
        Me.LinkLabel_ProblemFiles.Visible = False
        '
        'MySyncFolderSetting
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(188, Byte), Integer), CType(CType(231, Byte), Integer), CType(CType(244, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(644, 450)
        Me.Controls.Add(Me.PictureBox_bottom)
        Me.Controls.Add(Me.PictureBox_Title)
        Me.Controls.Add(Me.Label_Form_Info)
        Me.Controls.Add(Me.Button_BuyNow)
        Me.Controls.Add(Me.TabControl_MySyncFolder)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "MySyncFolderSetting"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "MySyncFolder"
        CType(Me.TabControl_MySyncFolder, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabControl_MySyncFolder.ResumeLayout(False)
        Me.TabPage_Status.ResumeLayout(False)
        Me.TabPage_Status.PerformLayout()
        CType(Me.PictureBox_SyncNow, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ListView_LastSyncFile, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ProgressBar_NowSync, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage_AdvSetting.ResumeLayout(False)
        Me.TabPage_AdvSetting.PerformLayout()
        CType(Me.CheckBox_CreateShortcut, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CheckBox_ShowPop, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CheckBox_ShowOverlayIcon, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CheckBox_AutoSync, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage_MySyncFolderPath.ResumeLayout(False)
        Me.TabPage_MySyncFolderPath.PerformLayout()
        CType(Me.PictureBox_bottom, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox_Title, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TabControl_MySyncFolder As LidorSystems.IntegralUI.Containers.TabControl
    Friend WithEvents TabPage_Status As LidorSystems.IntegralUI.Containers.TabPage
    Friend WithEvents TabPage_AdvSetting As LidorSystems.IntegralUI.Containers.TabPage
    Friend WithEvents Label_Form_Info As System.Windows.Forms.Label
    Friend WithEvents Button_BuyNow As System.Windows.Forms.Button
    Friend WithEvents Button_Apply1 As System.Windows.Forms.Button
    Friend WithEvents PictureBox_Title As System.Windows.Forms.PictureBox
    Friend WithEvents Label_NowSync_PV As System.Windows.Forms.Label
    Friend WithEvents Label_SyncNowFileNameL As System.Windows.Forms.Label
    Friend WithEvents ProgressBar_NowSync As LidorSystems.IntegralUI.Controls.ProgressBar
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents Label_SyncNowFileName As System.Windows.Forms.Label
    Friend WithEvents Label_TabState_Title As System.Windows.Forms.Label
    Friend WithEvents TabPage_MySyncFolderPath As LidorSystems.IntegralUI.Containers.TabPage
    Friend WithEvents Label_TabMySyncFolderPath_Title As System.Windows.Forms.Label
    Friend WithEvents Label_TabAdvSetting_Title As System.Windows.Forms.Label
    Friend WithEvents Label_SetMySyncFolderPath As System.Windows.Forms.Label
    Friend WithEvents Label_SetMySyncFolderW As System.Windows.Forms.Label
    Friend WithEvents Label_Note As System.Windows.Forms.Label
    Friend WithEvents Button_Browse As System.Windows.Forms.Button
    Friend WithEvents TextBox_MySyncFolderPath As System.Windows.Forms.TextBox
    Friend WithEvents Button_Apply2 As System.Windows.Forms.Button
    Friend WithEvents ListView_LastSyncFile As LidorSystems.IntegralUI.Lists.ListView
    Friend WithEvents PictureBox_SyncNow As System.Windows.Forms.PictureBox
    Friend WithEvents CheckBox_ShowOverlayIcon As LidorSystems.IntegralUI.Controls.CheckBox
    Friend WithEvents CheckBox_AutoSync As LidorSystems.IntegralUI.Controls.CheckBox
    Friend WithEvents CheckBox_CreateShortcut As LidorSystems.IntegralUI.Controls.CheckBox
    Friend WithEvents CheckBox_ShowPop As LidorSystems.IntegralUI.Controls.CheckBox
    Friend WithEvents PictureBox_bottom As System.Windows.Forms.PictureBox
    Friend WithEvents LinkLabel_ProblemFiles As System.Windows.Forms.LinkLabel
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BookmarkSyncerSetting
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
        Dim FormatStyle1 As LidorSystems.IntegralUI.Style.ControlFormatStyle = New LidorSystems.IntegralUI.Style.ControlFormatStyle
        Dim BorderCornerShape1 As LidorSystems.IntegralUI.Style.BorderCornerShape = New LidorSystems.IntegralUI.Style.BorderCornerShape
        Dim CheckBoxButtonStyle1 As LidorSystems.IntegralUI.Controls.Style.CheckBoxButtonStyle = New LidorSystems.IntegralUI.Controls.Style.CheckBoxButtonStyle
        Dim CheckBoxButtonStyle2 As LidorSystems.IntegralUI.Controls.Style.CheckBoxButtonStyle = New LidorSystems.IntegralUI.Controls.Style.CheckBoxButtonStyle
        Dim CheckBoxButtonStyle3 As LidorSystems.IntegralUI.Controls.Style.CheckBoxButtonStyle = New LidorSystems.IntegralUI.Controls.Style.CheckBoxButtonStyle
        Dim ListColumnColorStyle1 As LidorSystems.IntegralUI.Lists.Style.ListColumnColorStyle = New LidorSystems.IntegralUI.Lists.Style.ListColumnColorStyle
        Dim ListColumnColorStyle2 As LidorSystems.IntegralUI.Lists.Style.ListColumnColorStyle = New LidorSystems.IntegralUI.Lists.Style.ListColumnColorStyle
        Dim ListViewColorStyle1 As LidorSystems.IntegralUI.Lists.Style.ListViewColorStyle = New LidorSystems.IntegralUI.Lists.Style.ListViewColorStyle
        Dim ListViewColumn1 As LidorSystems.IntegralUI.Lists.ListViewColumn = New LidorSystems.IntegralUI.Lists.ListViewColumn
        Dim ListViewColumn2 As LidorSystems.IntegralUI.Lists.ListViewColumn = New LidorSystems.IntegralUI.Lists.ListViewColumn
        Dim ListViewColumn3 As LidorSystems.IntegralUI.Lists.ListViewColumn = New LidorSystems.IntegralUI.Lists.ListViewColumn
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(BookmarkSyncerSetting))
        Dim TabPageColorStyle1 As LidorSystems.IntegralUI.Containers.Style.TabPageColorStyle = New LidorSystems.IntegralUI.Containers.Style.TabPageColorStyle
        Dim CommandButtonFormatStyle1 As LidorSystems.IntegralUI.Controls.Style.CommandButtonFormatStyle = New LidorSystems.IntegralUI.Controls.Style.CommandButtonFormatStyle
        Dim TabStripStyle1 As LidorSystems.IntegralUI.Containers.Style.TabStripStyle = New LidorSystems.IntegralUI.Containers.Style.TabStripStyle
        Dim ToolTipStyle1 As LidorSystems.IntegralUI.Controls.Style.ToolTipStyle = New LidorSystems.IntegralUI.Controls.Style.ToolTipStyle
        Me.TabControl_BookmarkSyncer = New LidorSystems.IntegralUI.Containers.TabControl
        Me.TabPage_AdvSetting = New LidorSystems.IntegralUI.Containers.TabPage
        Me.Label_Info = New System.Windows.Forms.Label
        Me.CheckBox_FireFox = New LidorSystems.IntegralUI.Controls.CheckBox
        Me.CheckBox_Chrome = New LidorSystems.IntegralUI.Controls.CheckBox
        Me.CheckBox_IE = New LidorSystems.IntegralUI.Controls.CheckBox
        Me.Label_SyncMyBookmark = New System.Windows.Forms.Label
        Me.Label_TabSetting_Title = New System.Windows.Forms.Label
        Me.Button_Apply1 = New System.Windows.Forms.Button
        Me.TabPage_Status = New LidorSystems.IntegralUI.Containers.TabPage
        Me.ListView_LastSyncFile = New LidorSystems.IntegralUI.Lists.ListView
        Me.Label_TabState_Title = New System.Windows.Forms.Label
        Me.Label_Form_Info = New System.Windows.Forms.Label
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog
        Me.PictureBox_Title = New System.Windows.Forms.PictureBox
        Me.Button_BuyNow = New System.Windows.Forms.Button
        Me.PictureBox_bottom = New System.Windows.Forms.PictureBox
        CType(Me.TabControl_BookmarkSyncer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabControl_BookmarkSyncer.SuspendLayout()
        Me.TabPage_AdvSetting.SuspendLayout()
        CType(Me.CheckBox_FireFox, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.CheckBox_Chrome, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.CheckBox_IE, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage_Status.SuspendLayout()
        CType(Me.ListView_LastSyncFile, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox_Title, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox_bottom, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TabControl_BookmarkSyncer
        '
        Me.TabControl_BookmarkSyncer.Controls.Add(Me.TabPage_AdvSetting)
        Me.TabControl_BookmarkSyncer.Cursor = System.Windows.Forms.Cursors.Default
        Me.TabControl_BookmarkSyncer.FadingSpeed = LidorSystems.IntegralUI.FadingSpeed.High
        BorderCornerShape1.BottomLeft = LidorSystems.IntegralUI.Style.CornerShape.Linear
        BorderCornerShape1.BottomRight = LidorSystems.IntegralUI.Style.CornerShape.Linear
        BorderCornerShape1.TopLeft = LidorSystems.IntegralUI.Style.CornerShape.Linear
        BorderCornerShape1.TopRight = LidorSystems.IntegralUI.Style.CornerShape.Linear
        FormatStyle1.BorderCornerShape = BorderCornerShape1
        FormatStyle1.BorderLineStyle = LidorSystems.IntegralUI.Style.LineStyle.None
        Me.TabControl_BookmarkSyncer.FormatStyle = FormatStyle1
        Me.TabControl_BookmarkSyncer.Location = New System.Drawing.Point(1, 24)
        Me.TabControl_BookmarkSyncer.Margin = New System.Windows.Forms.Padding(0)
        Me.TabControl_BookmarkSyncer.Name = "TabControl_BookmarkSyncer"
        Me.TabControl_BookmarkSyncer.Pages.AddRange(New Object() {Me.TabPage_Status, Me.TabPage_AdvSetting})
        Me.TabControl_BookmarkSyncer.ScrollPos = New System.Drawing.Point(0, 0)
        Me.TabControl_BookmarkSyncer.SelectedPage = Me.TabPage_AdvSetting
        TabPageColorStyle1.BackColor = System.Drawing.Color.Transparent
        TabPageColorStyle1.BackFadeColor = System.Drawing.Color.FromArgb(CType(CType(188, Byte), Integer), CType(CType(231, Byte), Integer), CType(CType(244, Byte), Integer))
        TabPageColorStyle1.FillStyle = LidorSystems.IntegralUI.Style.FillStyle.Solid
        Me.TabControl_BookmarkSyncer.SelectedPageStyle = TabPageColorStyle1
        Me.TabControl_BookmarkSyncer.ShowDropMarker = False
        Me.TabControl_BookmarkSyncer.ShowToolBar = False
        Me.TabControl_BookmarkSyncer.ShowToolTips = True
        Me.TabControl_BookmarkSyncer.Size = New System.Drawing.Size(650, 396)
        Me.TabControl_BookmarkSyncer.TabIndex = 67
        Me.TabControl_BookmarkSyncer.TabShape = LidorSystems.IntegralUI.Containers.TabShape.Classic
        Me.TabControl_BookmarkSyncer.TabSpacing = 0
        Me.TabControl_BookmarkSyncer.TabStop = False
        CommandButtonFormatStyle1.ContentSize = New System.Drawing.Size(0, 0)
        CommandButtonFormatStyle1.Spacing = 0
        CommandButtonFormatStyle1.Visibility = LidorSystems.IntegralUI.Controls.CommandButtonVisibility.ShowAlways
        Me.TabControl_BookmarkSyncer.TabStripButtonFormatStyle = CommandButtonFormatStyle1
        Me.TabControl_BookmarkSyncer.TabStripPlacement = LidorSystems.IntegralUI.Containers.TabStripPlacement.Top
        TabStripStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(246, Byte), Integer), CType(CType(253, Byte), Integer))
        TabStripStyle1.FillStyle = LidorSystems.IntegralUI.Style.FillStyle.Transparent
        TabStripStyle1.Padding = New System.Windows.Forms.Padding(0)
        Me.TabControl_BookmarkSyncer.TabStripStyle = TabStripStyle1
        ToolTipStyle1.BackFadeColor = System.Drawing.Color.White
        ToolTipStyle1.InitialDelay = 100
        Me.TabControl_BookmarkSyncer.ToolTipStyle = ToolTipStyle1
        '
        'TabPage_AdvSetting
        '
        Me.TabPage_AdvSetting.Controls.Add(Me.Label_Info)
        Me.TabPage_AdvSetting.Controls.Add(Me.CheckBox_FireFox)
        Me.TabPage_AdvSetting.Controls.Add(Me.CheckBox_Chrome)
        Me.TabPage_AdvSetting.Controls.Add(Me.CheckBox_IE)
        Me.TabPage_AdvSetting.Controls.Add(Me.Label_SyncMyBookmark)
        Me.TabPage_AdvSetting.Controls.Add(Me.Label_TabSetting_Title)
        Me.TabPage_AdvSetting.Controls.Add(Me.Button_Apply1)
        Me.TabPage_AdvSetting.Image = CType(resources.GetObject("TabPage_AdvSetting.Image"), System.Drawing.Image)
        Me.TabPage_AdvSetting.Location = New System.Drawing.Point(91, 2)
        Me.TabPage_AdvSetting.Margin = New System.Windows.Forms.Padding(0)
        Me.TabPage_AdvSetting.Name = "TabPage_AdvSetting"
        Me.TabPage_AdvSetting.SelectedImage = CType(resources.GetObject("TabPage_AdvSetting.SelectedImage"), System.Drawing.Image)
        Me.TabPage_AdvSetting.Size = New System.Drawing.Size(558, 392)
        Me.TabPage_AdvSetting.TabIndex = 0
        Me.TabPage_AdvSetting.TextBounds = CType(resources.GetObject("TabPage_AdvSetting.TextBounds"), System.Drawing.RectangleF)
        Me.TabPage_AdvSetting.TextSize = New System.Drawing.SizeF(0.0!, 0.0!)
        Me.TabPage_AdvSetting.ToolTip = "Advanced setting"
        Me.TabPage_AdvSetting.UseParentButtons = False
        Me.TabPage_AdvSetting.WordWrap = False
        '
        'Label_Info
        '
        Me.Label_Info.Location = New System.Drawing.Point(13, 205)
        Me.Label_Info.Name = "Label_Info"
        Me.Label_Info.Size = New System.Drawing.Size(527, 138)
        Me.Label_Info.TabIndex = 41
        Me.Label_Info.Text = "NOTE: BookmarkSyncer will share synchronized bookmarks between accounts. " & Global.Microsoft.VisualBasic.ChrW(10) & "A friendly reminding to you" & _
            ", when changing account occurs on this PC." & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'CheckBox_FireFox
        '
        CheckBoxButtonStyle1.ButtonSize = New System.Drawing.Size(18, 18)
        Me.CheckBox_FireFox.CheckButtonStyle = CheckBoxButtonStyle1
        Me.CheckBox_FireFox.Checked = True
        Me.CheckBox_FireFox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox_FireFox.Location = New System.Drawing.Point(12, 170)
        Me.CheckBox_FireFox.Name = "CheckBox_FireFox"
        Me.CheckBox_FireFox.Size = New System.Drawing.Size(535, 22)
        Me.CheckBox_FireFox.TabIndex = 36
        Me.CheckBox_FireFox.Text = "Mozilla Firefox"
        '
        'CheckBox_Chrome
        '
        CheckBoxButtonStyle2.ButtonSize = New System.Drawing.Size(18, 18)
        Me.CheckBox_Chrome.CheckButtonStyle = CheckBoxButtonStyle2
        Me.CheckBox_Chrome.Checked = True
        Me.CheckBox_Chrome.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox_Chrome.Location = New System.Drawing.Point(12, 135)
        Me.CheckBox_Chrome.Name = "CheckBox_Chrome"
        Me.CheckBox_Chrome.Size = New System.Drawing.Size(535, 22)
        Me.CheckBox_Chrome.TabIndex = 35
        Me.CheckBox_Chrome.Text = "Google Chrome"
        '
        'CheckBox_IE
        '
        CheckBoxButtonStyle3.ButtonSize = New System.Drawing.Size(18, 18)
        Me.CheckBox_IE.CheckButtonStyle = CheckBoxButtonStyle3
        Me.CheckBox_IE.Checked = True
        Me.CheckBox_IE.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox_IE.Location = New System.Drawing.Point(12, 100)
        Me.CheckBox_IE.Name = "CheckBox_IE"
        Me.CheckBox_IE.Size = New System.Drawing.Size(535, 22)
        Me.CheckBox_IE.TabIndex = 34
        Me.CheckBox_IE.Text = "Microsoft Internet Explorer"
        '
        'Label_SyncMyBookmark
        '
        Me.Label_SyncMyBookmark.Location = New System.Drawing.Point(13, 52)
        Me.Label_SyncMyBookmark.Name = "Label_SyncMyBookmark"
        Me.Label_SyncMyBookmark.Size = New System.Drawing.Size(527, 45)
        Me.Label_SyncMyBookmark.TabIndex = 31
        Me.Label_SyncMyBookmark.Text = "Sync my bookmark from below browser(s):"
        '
        'Label_TabSetting_Title
        '
        Me.Label_TabSetting_Title.AutoSize = True
        Me.Label_TabSetting_Title.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.Label_TabSetting_Title.Location = New System.Drawing.Point(10, 10)
        Me.Label_TabSetting_Title.Name = "Label_TabSetting_Title"
        Me.Label_TabSetting_Title.Size = New System.Drawing.Size(181, 27)
        Me.Label_TabSetting_Title.TabIndex = 30
        Me.Label_TabSetting_Title.Text = "General setting"
        '
        'Button_Apply1
        '
        Me.Button_Apply1.Location = New System.Drawing.Point(405, 361)
        Me.Button_Apply1.Name = "Button_Apply1"
        Me.Button_Apply1.Size = New System.Drawing.Size(142, 26)
        Me.Button_Apply1.TabIndex = 17
        Me.Button_Apply1.Text = "Apply"
        Me.Button_Apply1.UseVisualStyleBackColor = True
        '
        'TabPage_Status
        '
        Me.TabPage_Status.Controls.Add(Me.ListView_LastSyncFile)
        Me.TabPage_Status.Controls.Add(Me.Label_TabState_Title)
        Me.TabPage_Status.Image = CType(resources.GetObject("TabPage_Status.Image"), System.Drawing.Image)
        Me.TabPage_Status.Location = New System.Drawing.Point(0, 0)
        Me.TabPage_Status.Margin = New System.Windows.Forms.Padding(0)
        Me.TabPage_Status.Name = "TabPage_Status"
        Me.TabPage_Status.SelectedImage = CType(resources.GetObject("TabPage_Status.SelectedImage"), System.Drawing.Image)
        Me.TabPage_Status.Size = New System.Drawing.Size(0, 0)
        Me.TabPage_Status.TabIndex = 0
        Me.TabPage_Status.TextBounds = CType(resources.GetObject("TabPage_Status.TextBounds"), System.Drawing.RectangleF)
        Me.TabPage_Status.TextSize = New System.Drawing.SizeF(0.0!, 0.0!)
        Me.TabPage_Status.ToolTip = "Status"
        Me.TabPage_Status.UseParentButtons = False
        Me.TabPage_Status.WordWrap = False
        '
        'ListView_LastSyncFile
        '
        ListViewColorStyle1.BorderColor = System.Drawing.Color.FromArgb(CType(CType(204, Byte), Integer), CType(CType(204, Byte), Integer), CType(CType(204, Byte), Integer))
        ListViewColorStyle1.FixedBorderColor = System.Drawing.Color.FromArgb(CType(CType(204, Byte), Integer), CType(CType(204, Byte), Integer), CType(CType(204, Byte), Integer))
        Me.ListView_LastSyncFile.ColorStyle = ListViewColorStyle1
        ListViewColumn1.HeaderText = "Recently changed files"
        ListViewColumn1.Width = 247
        ListViewColumn2.HeaderText = "Date / Time"
        ListViewColumn2.Width = 105
        ListViewColumn3.HeaderText = "Device from"
        ListViewColumn3.Width = 102
        Me.ListView_LastSyncFile.Columns.AddRange(New Object() {ListViewColumn1, ListViewColumn2, ListViewColumn3})
        Me.ListView_LastSyncFile.ContentPanel.BackColor = System.Drawing.Color.Transparent
        Me.ListView_LastSyncFile.ContentPanel.Location = New System.Drawing.Point(3, 3)
        Me.ListView_LastSyncFile.ContentPanel.Name = ""
        Me.ListView_LastSyncFile.ContentPanel.Size = New System.Drawing.Size(456, 142)
        Me.ListView_LastSyncFile.ContentPanel.TabIndex = 3
        Me.ListView_LastSyncFile.ContentPanel.TabStop = False
        Me.ListView_LastSyncFile.Cursor = System.Windows.Forms.Cursors.Default
        Me.ListView_LastSyncFile.Footer = False
        Me.ListView_LastSyncFile.Location = New System.Drawing.Point(18, 85)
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
        Me.Label_TabState_Title.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.Label_TabState_Title.Location = New System.Drawing.Point(10, 11)
        Me.Label_TabState_Title.Name = "Label_TabState_Title"
        Me.Label_TabState_Title.Size = New System.Drawing.Size(537, 59)
        Me.Label_TabState_Title.TabIndex = 26
        Me.Label_TabState_Title.Text = "State"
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
        'BookmarkSyncerSetting
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(188, Byte), Integer), CType(CType(231, Byte), Integer), CType(CType(244, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(644, 450)
        Me.Controls.Add(Me.PictureBox_bottom)
        Me.Controls.Add(Me.PictureBox_Title)
        Me.Controls.Add(Me.Label_Form_Info)
        Me.Controls.Add(Me.Button_BuyNow)
        Me.Controls.Add(Me.TabControl_BookmarkSyncer)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "BookmarkSyncerSetting"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "BookmarkSyncer"
        CType(Me.TabControl_BookmarkSyncer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabControl_BookmarkSyncer.ResumeLayout(False)
        Me.TabPage_AdvSetting.ResumeLayout(False)
        Me.TabPage_AdvSetting.PerformLayout()
        CType(Me.CheckBox_FireFox, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CheckBox_Chrome, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CheckBox_IE, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage_Status.ResumeLayout(False)
        CType(Me.ListView_LastSyncFile, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox_Title, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox_bottom, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TabControl_BookmarkSyncer As LidorSystems.IntegralUI.Containers.TabControl
    Friend WithEvents TabPage_Status As LidorSystems.IntegralUI.Containers.TabPage
    Friend WithEvents TabPage_AdvSetting As LidorSystems.IntegralUI.Containers.TabPage
    Friend WithEvents Label_Form_Info As System.Windows.Forms.Label
    Friend WithEvents Button_BuyNow As System.Windows.Forms.Button
    Friend WithEvents Button_Apply1 As System.Windows.Forms.Button
    Friend WithEvents PictureBox_Title As System.Windows.Forms.PictureBox
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents Label_TabState_Title As System.Windows.Forms.Label
    Friend WithEvents Label_TabSetting_Title As System.Windows.Forms.Label
    Friend WithEvents ListView_LastSyncFile As LidorSystems.IntegralUI.Lists.ListView
    Friend WithEvents Label_SyncMyBookmark As System.Windows.Forms.Label
    Friend WithEvents CheckBox_FireFox As LidorSystems.IntegralUI.Controls.CheckBox
    Friend WithEvents CheckBox_Chrome As LidorSystems.IntegralUI.Controls.CheckBox
    Friend WithEvents CheckBox_IE As LidorSystems.IntegralUI.Controls.CheckBox
    Friend WithEvents Label_Info As System.Windows.Forms.Label
    Friend WithEvents PictureBox_bottom As System.Windows.Forms.PictureBox
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LogForm
    Inherits System.Windows.Forms.Form

    'Form 覆寫 Dispose 以清除元件清單。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    '為 Windows Form 設計工具的必要項
    Private components As System.ComponentModel.IContainer

    '注意: 以下為 Windows Form 設計工具所需的程序
    '可以使用 Windows Form 設計工具進行修改。
    '請不要使用程式碼編輯器進行修改。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim ListViewItem2 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem(New String() {"test1", "test2", "test3"}, -1)
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(LogForm))
        Me.ListView1 = New System.Windows.Forms.ListView
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader3 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader4 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader5 = New System.Windows.Forms.ColumnHeader
        Me.Button_SyncNow = New System.Windows.Forms.Button
        Me.Label_Error = New System.Windows.Forms.Label
        Me.Label_W = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'ListView1
        '
        Me.ListView1.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3, Me.ColumnHeader4, Me.ColumnHeader5})
        Me.ListView1.Items.AddRange(New System.Windows.Forms.ListViewItem() {ListViewItem2})
        Me.ListView1.Location = New System.Drawing.Point(12, 12)
        Me.ListView1.Name = "ListView1"
        Me.ListView1.Size = New System.Drawing.Size(524, 209)
        Me.ListView1.TabIndex = 0
        Me.ListView1.UseCompatibleStateImageBehavior = False
        Me.ListView1.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Time"
        Me.ColumnHeader1.Width = 88
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "FileName"
        Me.ColumnHeader2.Width = 112
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "Path"
        Me.ColumnHeader3.Width = 116
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Text = "reason"
        Me.ColumnHeader4.Width = 250
        '
        'ColumnHeader5
        '
        Me.ColumnHeader5.Text = "solution"
        Me.ColumnHeader5.Width = 250
        '
        'Button_SyncNow
        '
        Me.Button_SyncNow.BackgroundImage = Global.GalviZo.My.Resources.Resources.btn_gblue1
        Me.Button_SyncNow.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button_SyncNow.FlatAppearance.BorderSize = 0
        Me.Button_SyncNow.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button_SyncNow.ForeColor = System.Drawing.Color.White
        Me.Button_SyncNow.Location = New System.Drawing.Point(396, 300)
        Me.Button_SyncNow.Name = "Button_SyncNow"
        Me.Button_SyncNow.Size = New System.Drawing.Size(140, 29)
        Me.Button_SyncNow.TabIndex = 70
        Me.Button_SyncNow.Text = "即時同步"
        Me.Button_SyncNow.UseVisualStyleBackColor = False
        '
        'Label_Error
        '
        Me.Label_Error.Location = New System.Drawing.Point(13, 256)
        Me.Label_Error.Name = "Label_Error"
        Me.Label_Error.Size = New System.Drawing.Size(522, 38)
        Me.Label_Error.TabIndex = 71
        Me.Label_Error.Text = "共有%value%檔案未成功完成上傳。請重新啟動這些檔案之同步動作。"
        Me.Label_Error.Visible = False
        '
        'Label_W
        '
        Me.Label_W.ForeColor = System.Drawing.Color.FromArgb(CType(CType(178, Byte), Integer), CType(CType(77, Byte), Integer), CType(CType(82, Byte), Integer))
        Me.Label_W.Location = New System.Drawing.Point(13, 224)
        Me.Label_W.Name = "Label_W"
        Me.Label_W.Size = New System.Drawing.Size(521, 26)
        Me.Label_W.TabIndex = 72
        Me.Label_W.Text = "※You may reference our recommended approaches and try to solve the failure files b" & _
            "efore ""Restart sync""."
        Me.Label_W.Visible = False
        '
        'LogForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(228, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(548, 341)
        Me.Controls.Add(Me.Label_W)
        Me.Controls.Add(Me.Label_Error)
        Me.Controls.Add(Me.Button_SyncNow)
        Me.Controls.Add(Me.ListView1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "LogForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ListView1 As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents Button_SyncNow As System.Windows.Forms.Button
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents Label_Error As System.Windows.Forms.Label
    Friend WithEvents ColumnHeader5 As System.Windows.Forms.ColumnHeader
    Friend WithEvents Label_W As System.Windows.Forms.Label
End Class

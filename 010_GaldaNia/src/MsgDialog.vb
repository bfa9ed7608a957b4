' Displays a configurable message dialog whose title, text, button captions and link target come
' from public fields, which must be set before the form loads because they are read only in the
' Load handler. The OK button tries to open the stored link, closes the dialog with OK and then
' exits the whole application, while the Cancel button only closes it with Cancel.
Imports System.Diagnostics.Process
Public Class MsgDialog
    Public Show_Msg As String = ""
    Public Show_Title As String = ""
    Public Show_LinkArea As LinkArea
    Public Show_LinkAction As String = ""
    ''' <summary>
    ''' Left empty by default, so the OK button shows no caption unless the caller sets one.
    ''' </summary>
    Public Show_Button As String = ""
    Public Show_Button_Cancel As String = "Cancel"

    '跳出Dialog
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
        Application.Exit()
    End Sub

    Private Sub MsgDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = Show_Title
        Me.Label_Msg.Text = Show_Msg
        Me.Button_OK.Text = Show_Button
        Me.Button_Cancel.Text = Show_Button_Cancel
        '设置对话框在屏幕右下角
        Me.Left = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width - Me.Width
        Me.Top = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height - Me.Height
    End Sub

    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)
        '打开链接
        Try
            OpenUrl(Me.Show_LinkAction)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Button_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_OK.Click
        ' A failed launch is ignored so the dialog still closes and exits.
        Try
            OpenUrl(Me.Show_LinkAction)
        Catch ex As Exception

        End Try
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
        Application.Exit()
    End Sub

    Private Sub OpenUrl(ByVal linkurl As String)
        '打开链接
        Dim inputpage As String = ""
        Try
            inputpage = linkurl
            ' Start comes from the Process import and hands the string to the shell; any exception
            ' is swallowed.
            Start(inputpage)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Button_Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Cancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub PictureBox2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub
End Class

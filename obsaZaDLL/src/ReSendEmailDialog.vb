Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Shown when a sign-in answers that the e-mail address is not verified yet: the user verifies
''' it and signs in again (OK), or gives up (Cancel). The service can send the mail again.
''' </summary>
Friend Class ReSendEmailDialog
    Inherits Form

    Friend ReadOnly Label_Msg As New Label
    Friend ReadOnly Button_ReSendEmail As New Button
    Friend ReadOnly Button_Login As New Button
    Friend ReadOnly Button_Cancel As New Button

    Private ReadOnly SAPI As ServerAPI
    Private ReadOnly UserId As String

    Public Sub New(ByVal pf As PublicFunction, ByVal userId As String, ByVal sapi As ServerAPI)
        Me.SAPI = sapi
        Me.UserId = userId
        Text = pf.GetWording("BrivetixStorageNewName", True)
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(380, 150)

        Label_Msg.SetBounds(12, 12, 356, 90)
        Label_Msg.Text = userId & vbCrLf & vbCrLf & pf.GetWording("Form_remind_verification", True)
        Button_ReSendEmail.SetBounds(12, 112, 144, 26)
        Button_ReSendEmail.Text = pf.GetWording("Button_ReSendEmail", True)
        AddHandler Button_ReSendEmail.Click, AddressOf Button_ReSendEmail_Click
        Button_Login.SetBounds(162, 112, 120, 26)
        Button_Login.Text = pf.GetWording("Button_LoginAgain", True)
        Button_Login.DialogResult = DialogResult.OK
        Button_Cancel.SetBounds(288, 112, 80, 26)
        Button_Cancel.Text = pf.GetWording("Button_Cancel", True)
        Button_Cancel.DialogResult = DialogResult.Cancel
        Controls.AddRange(New Control() {Label_Msg, Button_ReSendEmail, Button_Login, Button_Cancel})
        AcceptButton = Button_Login
        CancelButton = Button_Cancel
        pf.ChangeFormLabelFontToSystemFort(Me)
    End Sub

    ''' <summary>Once the service has sent the mail again, the button has done its work.</summary>
    Private Sub Button_ReSendEmail_Click(ByVal sender As Object, ByVal e As EventArgs)
        Button_ReSendEmail.Enabled = SAPI.API_ReSendEmail(UserId) <> "0"
    End Sub
End Class

Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Shown when a sign-in answers that the e-mail address is not verified yet: the user verifies
''' it and signs in again (OK), or gives up (Cancel).
''' </summary>
Friend Class ReSendEmailDialog
    Inherits Form

    Friend ReadOnly Label_Msg As New Label
    Friend ReadOnly Button_Login As New Button
    Friend ReadOnly Button_Cancel As New Button

    Public Sub New(ByVal pf As PublicFunction, ByVal userId As String)
        Text = pf.GetWording("BrivetixStorageNewName", True)
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(380, 150)

        Label_Msg.SetBounds(12, 12, 356, 90)
        Label_Msg.Text = userId & vbCrLf & vbCrLf & pf.GetWording("Form_remind_verification", True)
        Button_Login.SetBounds(162, 112, 120, 26)
        Button_Login.Text = pf.GetWording("Button_LoginAgain", True)
        Button_Login.DialogResult = DialogResult.OK
        Button_Cancel.SetBounds(288, 112, 80, 26)
        Button_Cancel.Text = pf.GetWording("Button_Cancel", True)
        Button_Cancel.DialogResult = DialogResult.Cancel
        Controls.AddRange(New Control() {Label_Msg, Button_Login, Button_Cancel})
        AcceptButton = Button_Login
        CancelButton = Button_Cancel
        pf.ChangeFormLabelFontToSystemFort(Me)
    End Sub
End Class

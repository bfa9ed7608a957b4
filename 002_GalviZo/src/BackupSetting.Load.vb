' When the form loads, it fills in the form's wording, selects the Status tab and brings the
' window to the front, and when the PC-over-limit flag is set it shows a warning in Label_W.
Imports GalviZo.PublicVariables
Imports GalviZo.CommonFunction
Imports GalviZo.ShareFunction
Imports GalviZo.ProgressForm
Imports obsaZaDLL.AssistFunc

Imports System.Threading
Imports GalviZo.FolderWatch
Imports GalviZo.BriveriaBackupModule
Imports GalviZo.BriveriaBackupLib
Imports Microsoft.Win32
Imports GalviZo.LivehubWeb_Module

Partial Public Class BackupSetting
    Inherits System.Windows.Forms.Form

    Private Sub GalviZo_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.LoadFormWording()

        'Link Label Go To BackupData
        Try
            Me.LinkLabel_GoToBackupData.Text = PF.GetWording("Where_to_access_backeddata", True)
            ' The link starts at 0 and spans the whole text length, so a click anywhere on the
            ' label hits it.
            LinkLabel_GoToBackupData.Links.Add(0, LinkLabel_GoToBackupData.Text.Length)
        Catch ex As Exception

        End Try

        Me.TabControl_Backup.SelectedPage = Me.TabPage_Status
        LoadTabState()
        ' Setting TopMost on and then off raises the window above others once, without keeping it
        ' pinned.
        TopMost = True
        TopMost = False

        'pc over limit
        Try
            If PF.Backup_BackupPcOverLimit = True Then         'pc over
                Me.Label_W.Links.Clear()
                Dim pcmsg As String = ""
                ' The two leading line breaks push the message down within the label.
                pcmsg = ControlChars.CrLf + ControlChars.CrLf + PF.GetWording("Form_BackupSetup_Fail_2_TransparentRichTextBox_Msg1", True)
                Try
                    ' If this replacement throws, the message keeps its %value% placeholder.
                    pcmsg = pcmsg.Replace("%value%", CStr(SAPI.Backup_MaxBackupPC))
                Catch ex As Exception

                End Try

                Me.Label_W.Text = pcmsg
                Me.Label_W.Tag = ""
                If RunOnecMsgbox_Pcoverlimit = True Then

                    RunOnecMsgbox_Pcoverlimit = False
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class

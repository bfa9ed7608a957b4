Option Explicit On
Public Class AskUpdate
    Dim StartTime As Date
    Dim CountValue As Integer = 60
    Dim exitflag As Boolean = False
    Public Lang As String = ""

    ''' <summary>
    ''' A close is kept as OK only when exitflag is set, so the title-bar close and "Remind me
    ''' later" both return Cancel.
    ''' </summary>
    Private Sub AskUpdate_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If exitflag = True Then
        Else
            DialogResult = Windows.Forms.DialogResult.Cancel
        End If
    End Sub

    Private Sub AskUpdate_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim tMsg As String = ""
        Dim tMsg1 As String = ""

        ' Each text sits in its own Try, so one failing lookup leaves only that control with its
        ' designer text.
        Try
            ' Appending "" turns a missing resource (Nothing) into an empty string, so any key not
            ' found for Lang falls back to the US text.
            tMsg = Trim(My.Resources.ResourceManager.GetObject("Updater_msg_title_" & Lang) & "")
            If tMsg = "" Then
                tMsg = Trim(My.Resources.ResourceManager.GetObject("Updater_msg_title_US") & "")
            End If
            Me.Text = tMsg
        Catch ex As Exception
        End Try

        Try
            tMsg = Trim(My.Resources.ResourceManager.GetObject("Updater_msg_" & Lang) & "")
            If tMsg = "" Then
                tMsg = Trim(My.Resources.ResourceManager.GetObject("Updater_msg_US") & "")
            End If

            tMsg1 = Trim(My.Resources.ResourceManager.GetObject("Updater_msg1_" & Lang) & "")
            If tMsg1 = "" Then
                tMsg1 = Trim(My.Resources.ResourceManager.GetObject("Updater_msg1_US") & "")
            End If
            Label_Msg.Text = tMsg & vbNewLine & tMsg1
        Catch ex As Exception
        End Try

        Try
            tMsg = Trim(My.Resources.ResourceManager.GetObject("Update_btn_remind_later_" & Lang) & "")
            If tMsg = "" Then
                tMsg = Trim(My.Resources.ResourceManager.GetObject("Update_btn_remind_later_US") & "")
            End If
            Button_Later.Text = tMsg
        Catch ex As Exception
        End Try
        Try
            tMsg = Trim(My.Resources.ResourceManager.GetObject("Update_btn_update_now_" & Lang) & "")
            If tMsg = "" Then
                tMsg = Trim(My.Resources.ResourceManager.GetObject("Update_btn_update_now_US") & "")
            End If
            Button_Download.Text = tMsg
        Catch ex As Exception
        End Try

    End Sub

    Private Sub CountTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CountTimer.Tick
        ' The timer is stopped during the tick so handlers don't overlap, and restarted at the end
        ' unless the dialog is closing.
        CountTimer.Stop()
        Try
            Dim CountValueTmp As Integer = 0
            Dim CountValueStr As String = ""
            ' Remaining seconds equal 60 minus seconds since StartTime; after 45 seconds the
            ' button shows "(15)".
            CountValueTmp = CInt(DateDiff(DateInterval.Second, StartTime, Now))
            CountValueTmp = 60 - CountValueTmp
            CountValueStr = Trim(My.Resources.ResourceManager.GetObject("Update_btn_update_now" & Lang) & "")
            If CountValueStr = "" Then
                CountValueStr = Trim(My.Resources.ResourceManager.GetObject("Update_btn_update_now_US") & "")
            End If
            Button_Download.Text = CountValueStr & " (" & CountValueTmp & ")"

            If (CountValueTmp = 0) Then
                ' exitflag keeps FormClosing from replacing OK with Cancel.
                exitflag = True
                DialogResult = Windows.Forms.DialogResult.OK
                Exit Sub
            End If
        Catch ex As Exception
        End Try

        CountTimer.Start()
    End Sub

    Private Sub Button_Download_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Download.Click
        Try
            exitflag = True
            CountTimer.Stop()
        Catch ex As Exception
        End Try
        DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Button_Later_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Later.Click
        Try
            exitflag = False
            CountTimer.Stop()
        Catch ex As Exception
        End Try
        Me.Close()

    End Sub
End Class

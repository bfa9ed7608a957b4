Namespace My

    Partial Friend Class MyApplication

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Public Sub New()
            MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
            Me.IsSingleInstance = false
            Me.EnableVisualStyles = true
            Me.SaveMySettingsOnExit = true
            Me.ShutDownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
        End Sub

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.InstallAction.InstallAction
        End Sub

        ' InstallAction_Load ends with Application.Exit, which under Mono disposes the form before
        ' the run loop has finished showing it; the action is done by then, so the run ends quietly.
        Protected Overrides Sub OnRun()
            Try
                MyBase.OnRun()
            Catch ex As ObjectDisposedException
            End Try
        End Sub
    End Class
End Namespace

''' <summary>
''' The program's start: it prepares the shared settings and the service connection as the other
''' programs' loaders do, then shows the bookmark syncer's settings window.
''' </summary>
Public Module Program
    <STAThread()>
    Public Sub Main()
        Application.EnableVisualStyles()
        Dim PF As obsaZaDLL.PublicFunction = obsaZaDLL.PublicFunction.GetPF("200809170900", False)
        PF.NowWorkingAP_ForResx = AP_Name
        Dim Setting As New BookmarkSyncerSetting()
        Setting.PF = PF
        Setting.SAPI = obsaZaDLL.ServerAPI.GetServerAPI(PF, "")
        Application.Run(Setting)
    End Sub
End Module

''' <summary>
''' The program's start: it prepares the shared settings and the service connection as the other
''' programs' loaders do, then runs the mobile-app wizard as its main window.
''' </summary>
Public Module Program
    <STAThread()>
    Public Sub Main()
        Application.EnableVisualStyles()
        Dim PF As obsaZaDLL.PublicFunction = obsaZaDLL.PublicFunction.GetPF("200809170900", False)
        PF.NowWorkingAP_ForResx = AP_Name
        PF.CreateUserRegSetting(RegKey_Name)
        Dim Wizard As New GoToMoblieWizard()
        Wizard.PF = PF
        Wizard.SAPI = obsaZaDLL.ServerAPI.GetServerAPI(PF, "")
        Application.Run(Wizard)
    End Sub
End Module

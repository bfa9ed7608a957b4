Imports obsaZaDLL
Imports ActionForm = InstallAction.InstallAction

Public Class InstallActionTests

    Private Const YoStore As String = "SOFTWARE\OBSAZA\OmniStore\YoStore"
    Private Const OverlayClsid As String = "SOFTWARE\Classes\CLSID\{FE25455D-B4C2-4E32-97D2-92632EC1C224}"
    Private Const Approved As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Shell Extensions\Approved"
    Private Const OldProduct As String = "Software\Microsoft\Installer\Products\BECA6BED814C08841933C1E59BFACB97"

    ' Starts the program as the installer does: mono InstallAction.exe <argument>.
    Private Shared Sub RunInstallAction(ByVal Argument As String, Optional ByVal WorkDir As String = Nothing, Optional ByVal Home As String = Nothing, Optional ByVal Model As String = Nothing)
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "InstallAction.exe") & """ " & Argument)
        psi.UseShellExecute = False
        If WorkDir IsNot Nothing Then psi.WorkingDirectory = WorkDir
        If Home IsNot Nothing Then psi.EnvironmentVariables("HOME") = Home : psi.EnvironmentVariables.Remove("XDG_CONFIG_HOME")
        If Model IsNot Nothing Then psi.EnvironmentVariables("ASPRODUCTHELPER_MODEL") = Model
        Using p As Process = Process.Start(psi)
            Assert.True(p.WaitForExit(60000))
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub

    Private Shared Function TempDir() As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "installaction-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    <Fact>
    Public Sub KillAllProcessEndsListedProgramsNativeAndUnderMono()
        Dim dir As String = TempDir()
        Dim galvizo As String = Path.Combine(dir, "galvizo")
        File.Copy("/bin/sleep", galvizo)
        Process.Start("chmod", "+x " & galvizo).WaitForExit()
        ' A program under Mono is a "mono-sgen" process, known by its module, here the engine's name.
        File.WriteAllText(Path.Combine(dir, "idle.cs"), "class Idle { static void Main() { System.Threading.Thread.Sleep(120000); } }")
        Process.Start("mcs", "-out:""" & Path.Combine(dir, "BriveriaWSService.exe") & """ """ & Path.Combine(dir, "idle.cs") & """").WaitForExit()
        Using running As Process = Process.Start(galvizo, "120"), engine As Process = Process.Start("mono", """" & Path.Combine(dir, "BriveriaWSService.exe") & """")
            RunInstallAction("KillAllProcess")
            Assert.True(running.WaitForExit(10000))
            Assert.True(engine.WaitForExit(10000))
        End Using
        Directory.Delete(dir, True)
    End Sub

    <Theory>
    <InlineData("InstallKillAction", True)>
    <InlineData("UninstallClearReg", True)>
    <InlineData("", False)>
    <InlineData("SomethingElse", False)>
    Public Sub ClearRegActionsDeleteTheShellAndInstallerRegistrations(ByVal Argument As String, ByVal Deletes As Boolean)
        Registry.LocalMachine.CreateSubKey(OverlayClsid).Close()
        Using k As RegistryKey = Registry.LocalMachine.CreateSubKey(Approved)
            k.SetValue("{fe25455d-b4c2-4e32-97d2-92632ec1c224}", "overlay")
        End Using
        Registry.CurrentUser.CreateSubKey(OldProduct).Close()

        RunInstallAction(Argument)

        Assert.Equal(Deletes, Registry.LocalMachine.OpenSubKey(OverlayClsid) Is Nothing)
        Using k As RegistryKey = Registry.LocalMachine.OpenSubKey(Approved)
            Assert.Equal(Deletes, k.GetValue("{fe25455d-b4c2-4e32-97d2-92632ec1c224}") Is Nothing)
        End Using
        Assert.Equal(Deletes, Registry.CurrentUser.OpenSubKey(OldProduct) Is Nothing)
        Registry.LocalMachine.DeleteSubKeyTree(OverlayClsid, False)
        Registry.CurrentUser.DeleteSubKeyTree(OldProduct, False)
    End Sub

    <Fact>
    Public Sub UninstallKillActionDeletesTheProgramAndPanelFolders()
        Dim dir As String = TempDir()
        ' The engine's records: "aws" on the drive of the application data folder, "/:/aws" here.
        Dim aws As String = Path.GetFullPath(PublicFunction.GetPF(200809170900).GetSystemDefaultDisk() & "aws")
        Dim panel As String = Path.Combine(dir, ".config") & "\Briveria WebStorage\panel"
        Directory.CreateDirectory(aws)
        File.WriteAllText(Path.Combine(aws, "left.txt"), "x")
        Directory.CreateDirectory(panel)

        RunInstallAction("UninstallKillAction", WorkDir:=dir, Home:=dir)

        Assert.False(Directory.Exists(aws))
        Assert.False(Directory.Exists(panel))
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub CheckBRIVERIAModelStoresTheModelForThisMachine()
        Using k As RegistryKey = Registry.LocalMachine.CreateSubKey(YoStore)
            k.DeleteValue("AM", False)
        End Using

        RunInstallAction("CheckBRIVERIAModel", Model:="2")

        Dim CR As New CRijndael
        Using k As RegistryKey = Registry.LocalMachine.OpenSubKey(YoStore, True), f As New ActionForm
            Assert.Equal("BRIVERIA_MODEL_Desktop", CR.StringDecrypt(CR.StringDecrypt(k.GetValue("AM"), f.GetPC_ID()), ""))
            k.DeleteValue("AM")
        End Using
    End Sub

    <Theory>
    <InlineData("1", ActionForm.BriveriaModel.BRIVERIA_MODEL_Motherboard)>
    <InlineData("2", ActionForm.BriveriaModel.BRIVERIA_MODEL_Desktop)>
    <InlineData("3", ActionForm.BriveriaModel.BRIVERIA_MODEL_AIO_EBOX)>
    <InlineData("-1", ActionForm.BriveriaModel.BRIVERIA_MODEL_UnKnown)>
    <InlineData("16", ActionForm.BriveriaModel.BRIVERIA_MODEL_Error)>
    <InlineData("10", ActionForm.BriveriaModel.BRIVERIA_MODEL_UnKnown)>
    Public Sub CheckBriveriaModelMapsTheHelpersCode(ByVal Code As String, ByVal Expected As ActionForm.BriveriaModel)
        Environment.SetEnvironmentVariable("ASPRODUCTHELPER_MODEL", Code)
        Try
            Using f As New ActionForm
                Assert.Equal(Expected, f.CheckBriveriaModel())
            End Using
        Finally
            Environment.SetEnvironmentVariable("ASPRODUCTHELPER_MODEL", Nothing)
        End Try
    End Sub

End Class

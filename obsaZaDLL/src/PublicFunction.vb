Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.Win32

''' <summary>
''' What every program of the product shares: the stored credentials, settings and status in the
''' registry store HKCU SOFTWARE\OBSAZA\OmniStore\YoStore (the engine reads and writes the same
''' values), the wording, paths and the control of the background engine. Each program gets the
''' one instance of its process from GetPF.
''' </summary>
Public Class PublicFunction

    Public Enum debugType
        Access = 0
        err = 1
        information = 2
        Msgbox = 3
        runProcess = 4
        debugSystem = 5
        debugError = 6
    End Enum

    Public Enum LogLevel
        information = 0
        warning = 1
        [error] = 2
    End Enum

    Public Class OnSyncScanStatus
        ''' <summary>The engine writes "0" when idle and "1" while it scans or syncs.</summary>
        Public Enum ENUM_Sync_Statue
            Complete = 0
            OnSyncScan_As_OnLog = 1
        End Enum
    End Class

    Private Const YoStoreKey As String = "SOFTWARE\OBSAZA\OmniStore\YoStore"
    Private Const EngineName As String = "BriveriaWSService"
    Private Const PanelName As String = "BriveriaWSPanel"
    Private Const DefaultPortalURL As String = "https://portal.example"

    Private Shared ThePF As PublicFunction
    Private Shared PC_ID As String
    Private Shared ReadOnly SharedLock As New Object
    Private Shared Wording As Dictionary(Of String, String)

    Private _NowWorkingAP_ForResx As String = ""
    Private StatProcessedFiles, StatTotalFiles, StatProcessedSize, StatTotalSize As Long

    ''' <summary>The process's PublicFunction. Every launcher passes the same key.</summary>
    Public Shared Function GetPF(ByVal key As Long, Optional ByVal flag As Boolean = False) As PublicFunction
        Return GetPF(CStr(key), flag)
    End Function

    Public Shared Function GetPF(ByVal key As String, Optional ByVal flag As Boolean = False) As PublicFunction
        SyncLock SharedLock
            If ThePF Is Nothing Then ThePF = New PublicFunction
            Return ThePF
        End SyncLock
    End Function

#Region "Registry store"
    Private Shared Function ReadValue(ByVal subKey As String, ByVal name As String) As String
        Try
            Using rk As RegistryKey = Registry.CurrentUser.OpenSubKey(YoStoreKey & subKey)
                If rk IsNot Nothing Then
                    Dim v As Object = rk.GetValue(name)
                    If v IsNot Nothing Then Return CStr(v)
                End If
            End Using
        Catch ex As Exception
        End Try
        Return ""
    End Function

    Private Shared Sub WriteValue(ByVal subKey As String, ByVal name As String, ByVal value As String)
        Try
            Using rk As RegistryKey = Registry.CurrentUser.CreateSubKey(YoStoreKey & subKey)
                rk.SetValue(name, value)
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Per-user values live under YoStore\&lt;plain user id&gt;; with no user there are none.</summary>
    Private Function ReadUserValue(ByVal subKey As String, ByVal name As String) As String
        Dim uid As String = GetUID
        If uid = "" Then Return ""
        Return ReadValue("\" & uid & "\" & subKey, name)
    End Function

    Private Sub WriteUserValue(ByVal subKey As String, ByVal name As String, ByVal value As String)
        Dim uid As String = GetUID
        If uid <> "" Then WriteValue("\" & uid & "\" & subKey, name, value)
    End Sub

    ''' <summary>The user's key YoStore\&lt;uid&gt;\subKey, Nothing with no user or no key.</summary>
    Private Function OpenUserKey(ByVal subKey As String, Optional ByVal writable As Boolean = False) As RegistryKey
        Dim uid As String = GetUID
        If uid = "" Then Return Nothing
        Try
            Return Registry.CurrentUser.OpenSubKey(YoStoreKey & "\" & uid & "\" & subKey, writable)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Function UserValueNames(ByVal subKey As String) As String()
        Try
            Using rk As RegistryKey = OpenUserKey(subKey)
                If rk IsNot Nothing Then Return rk.GetValueNames()
            End Using
        Catch ex As Exception
        End Try
        Return New String() {}
    End Function

    Private Sub DeleteUserValue(ByVal subKey As String, ByVal name As String)
        Try
            Using rk As RegistryKey = OpenUserKey(subKey, True)
                If rk IsNot Nothing Then rk.DeleteValue(name, False)
            End Using
        Catch ex As Exception
        End Try
    End Sub

    Private Function ReadSetting(ByVal name As String) As Boolean
        Return ReadUserValue("BackupSetting", name) = "1"
    End Function

    Private Sub WriteSetting(ByVal name As String, ByVal value As Boolean)
        WriteUserValue("BackupSetting", name, IIf(value, "1", "0"))
    End Sub

    Private Shared Function ToLong(ByVal s As String) As Long
        Dim n As Long
        Long.TryParse(s, n)
        Return n
    End Function

    Public Function OpenCurrentUserReg(ByVal path As String, ByVal writable As Boolean) As RegistryKey
        Try
            Return Registry.CurrentUser.OpenSubKey(path, writable)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
#End Region

#Region "Credentials and session"
    ''' <summary>Kept as the callers give it: "Encrypt:" and the doubly encrypted id.</summary>
    Public Property USERID() As String
        Get
            Return ReadValue("", "USERID")
        End Get
        Set(ByVal value As String)
            WriteValue("", "USERID", value)
        End Set
    End Property

    Public Property userPassword() As String
        Get
            Return ReadValue("", "USERPASSWORD")
        End Get
        Set(ByVal value As String)
            WriteValue("", "USERPASSWORD", value)
        End Set
    End Property

    Public ReadOnly Property USERID_Is_Null() As Boolean
        Get
            Return USERID = ""
        End Get
    End Property

    Public ReadOnly Property userPassword_Is_Null() As Boolean
        Get
            Return userPassword = ""
        End Get
    End Property

    ''' <summary>The plain user id of the stored credentials, "" when there is none.</summary>
    Public ReadOnly Property GetUID() As String
        Get
            Return DecodeStored(USERID)
        End Get
    End Property

    Public ReadOnly Property UserIdIsAutoAccount() As Boolean
        Get
            Return GetUID.StartsWith("@@")
        End Get
    End Property

    ''' <summary>How the credentials are stored: "Encrypt:" and two layers, the outer one keyed by the PC id.</summary>
    Friend Function EncodeStored(ByVal plain As String) As String
        With New CRijndael
            Return "Encrypt:" & .StringEncrypt(.StringEncrypt(plain, ""), GetPC_ID())
        End With
    End Function

    Private Function DecodeStored(ByVal value As String) As String
        If value.Length <= "Encrypt:".Length Then Return ""
        With New CRijndael
            Return .StringDecrypt(.StringDecrypt(value.Substring("Encrypt:".Length), GetPC_ID()), "")
        End With
    End Function

    ''' <summary>
    ''' A 16-character machine id: the first disk's PNPDeviceID, or the ProcessorId when the disk
    ''' query fails, its last 16 characters or repeated up to 16; "" when WMI gives neither (Mono),
    ''' as the engine's pcid. The outer key of the stored credentials.
    ''' </summary>
    Public Function GetPC_ID() As String
        If PC_ID IsNot Nothing Then Return PC_ID
        Dim id As String = ""
        Try
            For Each mo As System.Management.ManagementObject In New System.Management.ManagementObjectSearcher("SELECT PNPDeviceID FROM Win32_DiskDrive").Get()
                id = mo("PNPDeviceID")
                If id.Length > 0 Then Exit For
            Next
        Catch ex As Exception
            Try
                For Each mo As System.Management.ManagementObject In New System.Management.ManagementObjectSearcher("SELECT ProcessorId FROM Win32_Processor").Get()
                    id = mo("ProcessorId")
                    If id.Length > 0 Then Exit For
                Next
            Catch ex2 As Exception
            End Try
        End Try
        If id.Length > 16 Then
            id = id.Substring(id.Length - 16, 16)
        ElseIf id.Length > 0 And id.Length < 16 Then
            Do Until id.Length >= 16
                id = id & id
            Loop
            id = id.Substring(0, 16)
        End If
        PC_ID = id
        Return id
    End Function

    Public Property JustUseItUSERID() As String
        Get
            Return ReadValue("", "JustUseItUSERID")
        End Get
        Set(ByVal value As String)
            WriteValue("", "JustUseItUSERID", value)
        End Set
    End Property

    Public Property LoginFlag() As Boolean
        Get
            Return ReadValue("", "LoginFlag") = "1"
        End Get
        Set(ByVal value As Boolean)
            WriteValue("", "LoginFlag", IIf(value, "1", "0"))
        End Set
    End Property

    Public Property IsAgreeService() As Boolean
        Get
            Return ReadValue("", "IsAgreeService") = "1"
        End Get
        Set(ByVal value As Boolean)
            WriteValue("", "IsAgreeService", IIf(value, "1", "0"))
        End Set
    End Property

    Public Property Backup_SID() As String
        Get
            Return ReadValue("", "Backup_SID")
        End Get
        Set(ByVal value As String)
            WriteValue("", "Backup_SID", value)
        End Set
    End Property

    Public Property Sync_SID() As String
        Get
            Return ReadValue("", "Sync_SID")
        End Get
        Set(ByVal value As String)
            WriteValue("", "Sync_SID", value)
        End Set
    End Property

    Public Property Reg_AutoAccount_PackageSize() As String
        Get
            Return ReadValue("", "AutoAccount_PackageSize")
        End Get
        Set(ByVal value As String)
            WriteValue("", "AutoAccount_PackageSize", value)
        End Set
    End Property

    Public Property Reg_AutoAccount_PackageFreeSize() As String
        Get
            Return ReadValue("", "AutoAccount_PackageFreeSize")
        End Get
        Set(ByVal value As String)
            WriteValue("", "AutoAccount_PackageFreeSize", value)
        End Set
    End Property

    Public Property Reg_AutoAccount_PackageEDay() As String
        Get
            Return ReadValue("", "AutoAccount_PackageEDay")
        End Get
        Set(ByVal value As String)
            WriteValue("", "AutoAccount_PackageEDay", value)
        End Set
    End Property

    ''' <summary>The bubble message the engine shows next (its NewPop value).</summary>
    Public Property PopNewPopWindows() As String
        Get
            Return ReadValue("", "NewPop")
        End Get
        Set(ByVal value As String)
            WriteValue("", "NewPop", value)
        End Set
    End Property

    Public ReadOnly Property SelfActivationInfo() As String
        Get
            Return ReadValue("", "SINFO")
        End Get
    End Property

    Public ReadOnly Property ClientVersion() As String
        Get
            Return GetType(PublicFunction).Assembly.GetName().Version.ToString()
        End Get
    End Property

    Public ReadOnly Property PRODUCT_NAME() As String
        Get
            Dim name As String = ReadValue("", "PRODUCT_NAME")
            Return IIf(name = "", GetWording("BrivetixStorageNewName", True), name)
        End Get
    End Property

    Public ReadOnly Property LoginCheckTimerInterval() As Integer
        Get
            Return 1000
        End Get
    End Property

    ''' <summary>The storage service's address, the setting the engine reads too.</summary>
    Friend ReadOnly Property ServicePortalURL() As String
        Get
            Dim url As String = ReadValue("", "servicePortalURL")
            Return If(url = "", DefaultPortalURL, url)
        End Get
    End Property

    ''' <summary>True when the storage service at servicePortalURL answers at all.</summary>
    Public Function IsConnectionToWWW() As Boolean
        Try
            Dim req As Net.HttpWebRequest = Net.WebRequest.Create(ServicePortalURL)
            req.Method = "HEAD"
            req.Timeout = 5000
            req.GetResponse().Close()
            Return True
        Catch ex As Net.WebException
            Return ex.Response IsNot Nothing
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>The web sign-in token: user id, MD5 of the lower-case password and the time, encrypted.</summary>
    Public Function GetWebAuthenString() As String
        Return New CRijndael().StringEncrypt(GetUID & vbLf & PasswordHash(DecodeStored(userPassword)) & vbLf & Now.Ticks, "")
    End Function

    ''' <summary>How the service knows a password: the MD5 hex of its lower-case text.</summary>
    Friend Shared Function PasswordHash(ByVal password As String) As String
        Dim md5 As String = ""
        Using h As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
            For Each b As Byte In h.ComputeHash(System.Text.Encoding.UTF8.GetBytes(password.ToLower()))
                md5 &= b.ToString("x2")
            Next
        End Using
        Return md5
    End Function

    Public Function UrlEncodeWebAuthenString() As String
        Return Uri.EscapeDataString(GetWebAuthenString())
    End Function

    Public ReadOnly Property GetWebAuthenStringUrlEncode() As String
        Get
            Return UrlEncodeWebAuthenString()
        End Get
    End Property

    Public Function EncryptString(ByVal s As String, ByVal key As String, ByVal flag As Boolean) As String
        Return New CRijndael().StringEncrypt(s, key)
    End Function

    ''' <summary>
    ''' Asks the user to verify the e-mail address of userId before signing in again; the service
    ''' can send the verification mail again. True means "sign in again now", False that the user
    ''' gave up.
    ''' </summary>
    Public Function ShowReSendEmailDialog(ByVal userId As String, ByVal sapi As ServerAPI) As Boolean
        Using dlg As New ReSendEmailDialog(Me, userId, sapi)
            Return dlg.ShowDialog() = DialogResult.OK
        End Using
    End Function
#End Region

#Region "First run and per-user settings"
    ''' <summary>The program's own key YoStore\regKeyName, and the user's engine settings with the engine's defaults.</summary>
    Public Sub CreateUserRegSetting(ByVal regKeyName As String)
        Try
            Registry.CurrentUser.CreateSubKey(YoStoreKey & "\" & regKeyName).Close()
            If GetUID = "" Then Exit Sub
            Registry.CurrentUser.CreateSubKey(YoStoreKey & "\" & GetUID & "\" & regKeyName).Close()
            If ReadUserValue("BackupSetting", "AWSEnable") = "" Then
                WriteUserValue("BackupSetting", "AWSEnable", "1")
                WriteUserValue("BackupSetting", "BackupEnable", "1")
                WriteUserValue("BackupSetting", "HideBackupOverlayIcon", "0")
                WriteUserValue("BackupSetting", "HideSyncOverlayIcon", "0")
                WriteUserValue("BackupSetting", "DisableSystemTrayIcon", "1")
                WriteUserValue("BackupSetting", "PCFolderID", "-10000")
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Function CheckFunctionWizardHadRun(ByVal regKey As String, ByVal apName As String, Optional ByVal s As String = "") As Boolean
        Return ReadValue("\" & regKey, apName & "_WizardHadRun") = "1"
    End Function

    Public Sub SetFunctionWizardHadRun(ByVal regKey As String, ByVal apName As String, ByVal s As String)
        WriteValue("\" & regKey, apName & "_WizardHadRun", "1")
    End Sub
#End Region

#Region "Wording and language"
    Public WriteOnly Property NowWorkingAP_ForResx() As String
        Set(ByVal value As String)
            _NowWorkingAP_ForResx = value
        End Set
    End Property

    ''' <summary>
    ''' The text of key from LANGUAGE\&lt;language&gt;.resx in the program folder (en-us.resx when
    ''' there is none for the language); the working program's own "&lt;AP&gt;_key" comes first.
    ''' "" for an empty or unknown key.
    ''' </summary>
    Public Function GetWording(ByVal key As String, Optional ByVal flag As Boolean = True) As String
        If String.IsNullOrEmpty(key) Then Return ""
        Dim text As String = Nothing
        Dim words As Dictionary(Of String, String) = LoadWording()
        If _NowWorkingAP_ForResx <> "" AndAlso words.TryGetValue(_NowWorkingAP_ForResx & "_" & key, text) Then Return text
        If words.TryGetValue(key, text) Then Return text
        Return ""
    End Function

    Private Function LoadWording() As Dictionary(Of String, String)
        SyncLock SharedLock
            If Wording Is Nothing Then
                Wording = New Dictionary(Of String, String)
                Dim file As String = Path.Combine(WorkFolder, "LANGUAGE", GetLanguageSet & ".resx")
                If Not IO.File.Exists(file) Then file = Path.Combine(WorkFolder, "LANGUAGE", "en-us.resx")
                Try
                    Using reader As New Resources.ResXResourceReader(file)
                        For Each entry As DictionaryEntry In reader
                            Wording(CStr(entry.Key)) = CStr(entry.Value)
                        Next
                    End Using
                Catch ex As Exception
                    debugLog(debugType.debugError, "GetWording: " & ex.Message)
                End Try
            End If
            Return Wording
        End SyncLock
    End Function

    Private Shared ReadOnly Languages As String() = {"en-us", "fr-fr", "de-de", "es-es", "ru-ru", "it-it", "ko-kr", "ja-jp", "ar-ae", "cs-cz", "da-dk", "el-gr", "fi-fi", "hu-hu", "nl-nl", "nb-no", "pl-pl", "sk-sk", "sv-se", "th-th", "tr-tr", "vi-vn"}

    ''' <summary>
    ''' The UI language as "xx-yy": YoStore UserLanguage, else the browser's AcceptLanguage, else
    ''' the system's, brought to one of the languages the product has (en-us otherwise).
    ''' </summary>
    Public ReadOnly Property GetLanguageSet() As String
        Get
            Dim lang As String = ReadValue("", "UserLanguage").Replace("_", "-")
            If lang <> "" Then Return lang
            Try
                Using rk As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Internet Explorer\International")
                    If rk IsNot Nothing Then lang = CStr(rk.GetValue("AcceptLanguage", "")).Split(","c)(0)
                End Using
            Catch ex As Exception
            End Try
            If lang = "" Then lang = Globalization.CultureInfo.InstalledUICulture.Name
            lang = lang.ToLower(Globalization.CultureInfo.InvariantCulture)
            Dim LS As String = Left(lang, 2)
            Select Case LS
                Case "zh"
                    If lang = "zh-hk" Or lang = "zh-mo" Then Return "zh-tw"
                    If lang = "zh-sg" Then Return "zh-cn"
                    Return lang
                Case "pt"
                    Return IIf(lang = "pt", "pt-pt", lang)
                Case "no"
                    Return "nb-no"
            End Select
            For Each code As String In Languages
                If code.StartsWith(LS & "-") Then Return code
            Next
            Return "en-us"
        End Get
    End Property

    ''' <summary>The language as the service writes it, e.g. "en_US".</summary>
    Public ReadOnly Property LanguageSetCheck_ForServer() As String
        Get
            Dim parts As String() = GetLanguageSet.Split("-"c)
            If parts.Length < 2 Then Return parts(0)
            Return parts(0) & "_" & parts(1).ToUpper(Globalization.CultureInfo.InvariantCulture)
        End Get
    End Property

    Public Sub ChangeFormLabelFontToSystemFort(ByVal f As Control)
        For Each c As Control In f.Controls
            If TypeOf c Is Label Then c.Font = New Font(SystemFonts.MessageBoxFont.FontFamily, c.Font.Size, c.Font.Style)
            ChangeFormLabelFontToSystemFort(c)
        Next
    End Sub
#End Region

#Region "Paths and logs"
    ''' <summary>The program folder, where this library is installed, ending in a separator.</summary>
    Public ReadOnly Property WorkFolder() As String
        Get
            Return Path.GetDirectoryName(GetType(PublicFunction).Assembly.Location) & Path.DirectorySeparatorChar
        End Get
    End Property

    ''' <summary>The product's data folder in the user's application data (the engine's, holding the legacy client.db).</summary>
    Public ReadOnly Property TempFolder() As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "BRIVERIA WebStorage") & Path.DirectorySeparatorChar
        End Get
    End Property

    ''' <summary>The drive the engine keeps its folders on (X:\aws, X:\BRIVERIA WebStorage): that of the application data folder.</summary>
    Public Function GetSystemDefaultDisk() As String
        Return Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData).Substring(0, 1) & ":\"
    End Function

    Private Shared ReadOnly Separators As Char() = {"\"c, "/"c}

    Public Function GetNameFromPath(ByVal path As String) As String
        Dim t As String = path.TrimEnd(Separators)
        Return t.Substring(t.LastIndexOfAny(Separators) + 1)
    End Function

    Public Function GetParentPathFromPath(ByVal path As String) As String
        Dim t As String = path.TrimEnd(Separators)
        Dim i As Integer = t.LastIndexOfAny(Separators)
        If i < 0 Then Return ""
        If i = 0 OrElse t(i - 1) = ":"c Then i += 1
        Return t.Substring(0, i)
    End Function

    ''' <summary>A size for people, "0 KB", "0.5 MB", "1.25 GB".</summary>
    Public Function SizeStrFromLength(ByVal n As Long) As String
        Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        If n < 1048576 Then Return (n / 1024).ToString("0.#", inv) & " KB"
        If n < 1073741824 Then Return (n / 1048576).ToString("0.#", inv) & " MB"
        Return (n / 1073741824).ToString("0.##", inv) & " GB"
    End Function

    Public Sub debugLog(ByVal t As debugType, ByVal msg As String)
        WriteLog(t.ToString(), msg)
    End Sub

    Public Sub LogEvent(ByVal source As String, ByVal msg As String, ByVal level As LogLevel)
        WriteLog(level.ToString(), source & ": " & msg)
    End Sub

    Private Sub WriteLog(ByVal kind As String, ByVal msg As String)
        Try
            Directory.CreateDirectory(TempFolder)
            File.AppendAllText(TempFolder & "debug.log", Now.ToString("yyyy-MM-dd HH:mm:ss") & " [" & kind & "] " & msg & Environment.NewLine)
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "Engine"
    ''' <summary>Starts the engine from the program folder; with restart, a running one is ended first so it reads the settings again.</summary>
    Public Sub RunBackupService(ByVal restart As Boolean)
        If restart Then KillRunningAWSservice()
        StartProgram(EngineName)
    End Sub

    Public Sub KillRunningAWSservice()
        For Each p As Process In FindProcesses(EngineName)
            Try
                p.Kill()
                p.WaitForExit(5000)
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>Starts the storage client (the panel).</summary>
    Public Sub RunBrivetixStorage()
        StartProgram(PanelName)
    End Sub

    ''' <summary>
    ''' The running copies of one of the product's programs: by process name, and by the program's
    ''' module in processes of a runtime that names them after itself (Mono: "mono-sgen").
    ''' </summary>
    Public Shared Function FindProcesses(ByVal name As String) As List(Of Process)
        Dim found As New List(Of Process)(Process.GetProcessesByName(name))
        For Each p As Process In Process.GetProcesses()
            Try
                If p.ProcessName.StartsWith("mono") Then
                    For Each m As ProcessModule In p.Modules
                        If String.Equals(m.ModuleName, name & ".exe", StringComparison.OrdinalIgnoreCase) Then found.Add(p)
                    Next
                End If
            Catch ex As Exception
            End Try
        Next
        Return found
    End Function

    Private Sub StartProgram(ByVal name As String)
        Try
            If FindProcesses(name).Count = 0 Then Process.Start(WorkFolder & name & ".exe")
        Catch ex As Exception
            debugLog(debugType.runProcess, name & ": " & ex.Message)
        End Try
    End Sub

    Public WriteOnly Property Backup_DBNeedReload() As Boolean
        Set(ByVal value As Boolean)
            WriteSetting("DBNeedReload", value)
        End Set
    End Property

    Public Property DisableSync() As Boolean
        Get
            Return ReadSetting("DisableSync")
        End Get
        Set(ByVal value As Boolean)
            WriteSetting("DisableSync", value)
        End Set
    End Property

    <Runtime.InteropServices.DllImport("shell32.dll", CharSet:=Runtime.InteropServices.CharSet.Unicode)>
    Private Shared Sub SHChangeNotify(ByVal eventId As Integer, ByVal flags As Integer, ByVal item1 As String, ByVal item2 As IntPtr)
    End Sub

    ''' <summary>Has the shell redraw the overlay icons of path (and below), or of everything for "".</summary>
    Public Sub Backup_ReflashExplorer(ByVal path As String, ByVal subFolders As Boolean)
        Try
            If path = "" Then
                SHChangeNotify(&H8000000, 0, Nothing, IntPtr.Zero) ' SHCNE_ASSOCCHANGED
            Else
                SHChangeNotify(IIf(subFolders, &H1000, &H2000), 5, path, IntPtr.Zero) ' SHCNE_UPDATEDIR / UPDATEITEM, SHCNF_PATHW
            End If
        Catch ex As Exception
            ' No shell to tell on this system.
        End Try
    End Sub

    ''' <summary>Drops the engine's overlay state (the .awo mirror under &lt;system disk&gt;aws) for path, and for its subfolders too.</summary>
    Public Sub Backup_ClearAllSubOIconAWO(ByVal path As String, ByVal subFolders As Boolean)
        Try
            Dim mirror As String = IO.Path.Combine(GetSystemDefaultDisk(), "aws", path.Replace(":", "").TrimStart(Separators))
            If Not subFolders Then mirror = IO.Path.Combine(mirror, ".awo")
            If Directory.Exists(mirror) Then Directory.Delete(mirror, True)
        Catch ex As Exception
            debugLog(debugType.debugError, "Backup_ClearAllSubOIconAWO: " & ex.Message)
        End Try
        Backup_ReflashExplorer(path, subFolders)
    End Sub

    ''' <summary>Drops the sync state of the sync folder, so the engine syncs it again from the start.</summary>
    Public Sub Backup_DeleteAll_Sync_AWO()
        If SyncFolderPath() <> "" Then Backup_ClearAllSubOIconAWO(SyncFolderPath(), True)
        WriteUserValue("ChangeSeq", "MySyncFolder", "")
    End Sub

    Public Sub CreateShortCut(ByVal name As String, ByVal folder As String, ByVal target As String, ByVal workDir As String, ByVal iconFile As String, ByVal iconIndex As Integer)
        Try
            Dim shell As New IWshRuntimeLibrary.WshShellClass
            Dim sc As IWshRuntimeLibrary.IWshShortcut = shell.CreateShortcut(Path.Combine(folder, name & ".lnk"))
            sc.TargetPath = target
            sc.WorkingDirectory = workDir
            sc.IconLocation = iconFile & "," & iconIndex
            sc.Save()
        Catch ex As Exception
            debugLog(debugType.debugError, "CreateShortCut: " & ex.Message)
        End Try
    End Sub
#End Region

#Region "Backup rules and settings"
    Public Sub Backup_AddRule(ByVal path As String)
        WriteUserValue("BackupSetting\BackupRule", path, "")
    End Sub

    Public Sub Backup_DelRule(ByVal path As String)
        DeleteUserValue("BackupSetting\BackupRule", path)
    End Sub

    ''' <summary>A new list of the rule paths, keyed by their position.</summary>
    Public Function Backup_GetRuleListFromRuletable() As SortedList
        Dim list As New SortedList
        For Each path As String In UserValueNames("BackupSetting\BackupRule")
            list.Add(list.Count, path)
        Next
        Return list
    End Function

    Private Shared Function IsSameOrUnder(ByVal path As String, ByVal root As String) As Boolean
        Dim p As String = path.TrimEnd(Separators)
        Dim r As String = root.TrimEnd(Separators)
        If p = "" Or r = "" Then Return False
        Return String.Equals(p, r, StringComparison.OrdinalIgnoreCase) OrElse (p.StartsWith(r, StringComparison.OrdinalIgnoreCase) AndAlso Array.IndexOf(Separators, p(r.Length)) >= 0)
    End Function

    ''' <summary>True when a backup rule covers path; with subRules also when a rule lies inside path.</summary>
    Public Function Backup_IsInRule(ByVal path As String, ByVal subRules As Boolean) As Boolean
        For Each rule As String In UserValueNames("BackupSetting\BackupRule")
            If IsSameOrUnder(path, rule) OrElse (subRules AndAlso IsSameOrUnder(rule, path)) Then Return True
        Next
        Return False
    End Function

    Public Function Backup_IsLocalDiskPath(ByVal path As String) As Boolean
        If path.StartsWith("\\") OrElse path.StartsWith("//") Then Return False
        Try
            Return New DriveInfo(IO.Path.GetPathRoot(path)).DriveType <> DriveType.Network
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>The sync folder: the one the user chose, else the one the engine uses.</summary>
    Private Function SyncFolderPath() As String
        Dim p As String = MySyncFolderState_MySyncFolderPath
        Return IIf(p = "", ReadUserValue("BackupSetting", "MainSyncFolder"), p)
    End Function

    Public Function CheckFolderIsSync(ByVal path As String) As Boolean
        Return IsSameOrUnder(path, SyncFolderPath())
    End Function

    Public ReadOnly Property Backup_PathUserAddFromMouseRight() As String
        Get
            Return ReadValue("", "Backup_PathUserAddFromMouseRight")
        End Get
    End Property

    Public Property Backup_Enable() As Boolean
        Get
            Return ReadSetting("BackupEnable")
        End Get
        Set(ByVal value As Boolean)
            WriteSetting("BackupEnable", value)
        End Set
    End Property

    Public ReadOnly Property Backup_ExcludeFileType_SplitChar() As String
        Get
            Return "|"
        End Get
    End Property

    Public Property Backup_ExcludeFileType() As String
        Get
            Return ReadUserValue("BackupSetting", "ExcludeFileType")
        End Get
        Set(ByVal value As String)
            WriteUserValue("BackupSetting", "ExcludeFileType", value)
        End Set
    End Property

    Public Property HideBackupOverlayIcon() As Boolean
        Get
            Return ReadSetting("HideBackupOverlayIcon")
        End Get
        Set(ByVal value As Boolean)
            WriteSetting("HideBackupOverlayIcon", value)
        End Set
    End Property

    Public Property ShowBackupPopUP_ItemFinish() As Boolean
        Get
            Return Not ReadSetting("HideBackupPopUP_ItemFinish")
        End Get
        Set(ByVal value As Boolean)
            WriteSetting("HideBackupPopUP_ItemFinish", Not value)
        End Set
    End Property

    Public Property ShowBackupPopUP_Schedule() As Boolean
        Get
            Return Not ReadSetting("HideBackupPopUP_Schedule")
        End Get
        Set(ByVal value As Boolean)
            WriteSetting("HideBackupPopUP_Schedule", Not value)
        End Set
    End Property

    Public Property ShowBackupPopUP_NoBackup() As Boolean
        Get
            Return Not ReadSetting("HideBackupPopUP_NoBackup")
        End Get
        Set(ByVal value As Boolean)
            WriteSetting("HideBackupPopUP_NoBackup", Not value)
        End Set
    End Property

    ''' <summary>Seconds without a backup before the engine reminds the user (its default is a week).</summary>
    Public Property ShowBackupPopUP_NoBackupDays() As Long
        Get
            Dim s As String = ReadUserValue("BackupSetting", "ShowBackupPopUP_NoBackupInterval")
            Return IIf(s = "", 604800, ToLong(s))
        End Get
        Set(ByVal value As Long)
            WriteUserValue("BackupSetting", "ShowBackupPopUP_NoBackupInterval", CStr(value))
        End Set
    End Property

    Public Property DisableBackupAutomation() As Boolean
        Get
            Return ReadSetting("DisableBackupAutomation")
        End Get
        Set(ByVal value As Boolean)
            WriteSetting("DisableBackupAutomation", value)
        End Set
    End Property

    ''' <summary>Weekdays 1 (Monday) to 7 joined by ","; the engine's default is every day.</summary>
    Public Property Schedule_BackupDay() As String
        Get
            Dim s As String = ReadUserValue("BackupSetting", "BackupDay")
            Return IIf(s = "", "1,2,3,4,5,6,7", s)
        End Get
        Set(ByVal value As String)
            WriteUserValue("BackupSetting", "BackupDay", value)
        End Set
    End Property

    Public Property Schedule_BackupStartTime() As String
        Get
            Dim s As String = ReadUserValue("BackupSetting", "BackupStartTime")
            Return IIf(s = "", "00:00", s)
        End Get
        Set(ByVal value As String)
            WriteUserValue("BackupSetting", "BackupStartTime", value)
        End Set
    End Property

    Public Property Schedule_BackupStopTime() As String
        Get
            Dim s As String = ReadUserValue("BackupSetting", "BackupStopTime")
            Return IIf(s = "", "23:59", s)
        End Get
        Set(ByVal value As String)
            WriteUserValue("BackupSetting", "BackupStopTime", value)
        End Set
    End Property
#End Region

#Region "Backup status"
    ''' <summary>Takes the engine's current totals; the counters below report this snapshot.</summary>
    Public Sub CountBackupAndSync()
        StatProcessedFiles = ToLong(ReadUserValue("Stat", "ProcessedFiles"))
        StatTotalFiles = ToLong(ReadUserValue("Stat", "TotalFiles"))
        StatProcessedSize = ToLong(ReadUserValue("Stat", "ProcessedSize"))
        StatTotalSize = ToLong(ReadUserValue("Stat", "TotalSize"))
    End Sub

    Public ReadOnly Property Backup_ProcessedFiles() As Long
        Get
            Return StatProcessedFiles
        End Get
    End Property

    Public ReadOnly Property Backup_TotalFiles() As Long
        Get
            Return StatTotalFiles
        End Get
    End Property

    Public ReadOnly Property Info_BackupFinishSize() As Long
        Get
            Return StatProcessedSize
        End Get
    End Property

    Public ReadOnly Property Info_BackupWaitSize() As Long
        Get
            Return Math.Max(0, StatTotalSize - StatProcessedSize)
        End Get
    End Property

    Public ReadOnly Property Info_BackupWaitFiles() As Long
        Get
            Return Math.Max(0, StatTotalFiles - StatProcessedFiles)
        End Get
    End Property

    Public ReadOnly Property Info_BackupPercent() As Integer
        Get
            If StatTotalSize <= 0 Then Return 0
            Return Math.Min(100, CInt(Math.Floor(StatProcessedSize * 100 / StatTotalSize)))
        End Get
    End Property

    ''' <summary>Now plus the waiting bytes at the engine's last measured upload speed (UploadBps, kbit/s).</summary>
    Public ReadOnly Property Info_BackupWillFinishTime() As Date
        Get
            Dim kbps As Long = ToLong(ReadUserValue("Stat", "UploadBps").Split("|"c)(0))
            If kbps <= 0 Then kbps = 256
            Return Now.AddSeconds(Info_BackupWaitSize / (kbps * 128))
        End Get
    End Property

    Public ReadOnly Property BackupState_BackupScanStatus() As Integer
        Get
            Return ToLong(ReadUserValue("Stat", "BackupScanStatus"))
        End Get
    End Property

    Public ReadOnly Property BackupState_BackupEventStatus() As Integer
        Get
            Return ToLong(ReadUserValue("Stat", "BackupEventStatus"))
        End Get
    End Property

    Public ReadOnly Property BackupState_OnProcessingBackupFile() As String
        Get
            Return ReadUserValue("File\OnProcessingBackupFile", "FilePath")
        End Get
    End Property

    Public ReadOnly Property BackupState_OnProcessingBackupFileSize() As Long
        Get
            Return ToLong(ReadUserValue("File\OnProcessingBackupFile", "FileSize"))
        End Get
    End Property

    Public ReadOnly Property BackupState_OnProcessingBackupFileProcessedSize() As Long
        Get
            Return ToLong(ReadUserValue("File\OnProcessingBackupFile", "ProcessedSize"))
        End Get
    End Property

    ''' <summary>Minutes since the engine's last backup run.</summary>
    Public ReadOnly Property BackupState_NoBackupCountDown() As Long
        Get
            Dim last As Date
            If Not Date.TryParse(ReadUserValue("Stat", "LastBackupTime"), last) Then Return 0
            Return Math.Max(0, CLng(Now.Subtract(last).TotalMinutes))
        End Get
    End Property

    ''' <summary>Bytes of a rule; the engine keeps them under Stat\&lt;rule path with \ as _&gt;.</summary>
    Public ReadOnly Property BackupState_RuleProcessedSize(ByVal path As String) As Long
        Get
            Return ToLong(ReadUserValue("Stat\" & path.Replace("\", "_"), "ProcessedSize"))
        End Get
    End Property

    Public ReadOnly Property BackupState_RuleTotalSize(ByVal path As String) As Long
        Get
            Return ToLong(ReadUserValue("Stat\" & path.Replace("\", "_"), "TotalSize"))
        End Get
    End Property

    Public Property Backup_FirstRun() As Integer
        Get
            Return ToLong(ReadUserValue("Stat", "BackupFirstRun"))
        End Get
        Set(ByVal value As Integer)
            WriteUserValue("Stat", "BackupFirstRun", CStr(value))
        End Set
    End Property

    Public ReadOnly Property Backup_BackupPcOverLimit() As Boolean
        Get
            Return ReadSetting("PCOverLimit")
        End Get
    End Property

    Public ReadOnly Property PC226() As Boolean
        Get
            Return ReadValue("", "PC226") = "1"
        End Get
    End Property

    Public ReadOnly Property EXP226() As Boolean
        Get
            Return ReadValue("", "EXP226") = "1"
        End Get
    End Property

    Public ReadOnly Property Sync_LastSyncTime() As String
        Get
            Return ReadUserValue("Stat", "LastSyncTime")
        End Get
    End Property
#End Region

#Region "MySyncFolder, bookmarks and Drive"
    ''' <summary>The sync folder the user chose; "" means the default one.</summary>
    Public Property MySyncFolderState_MySyncFolderPath() As String
        Get
            Return ReadUserValue("BackupSetting", "MySyncFolderPath")
        End Get
        Set(ByVal value As String)
            WriteUserValue("BackupSetting", "MySyncFolderPath", value)
        End Set
    End Property

    Public ReadOnly Property MySyncFolderState_OnProcessingMySyncFolderFile() As String
        Get
            Return ReadUserValue("File\OnProcessingMySyncFolderFile", "FilePath")
        End Get
    End Property

    ''' <summary>"upload", "download" or "".</summary>
    Public ReadOnly Property MySyncFolderState_OnProcessingMySyncFolderFile_isUpload() As String
        Get
            Return ReadUserValue("File\OnProcessingMySyncFolderFile", "Direction").ToLower()
        End Get
    End Property

    Public ReadOnly Property MySyncFolderState_OnProcessingMySyncFolderFileSize() As Long
        Get
            Return ToLong(ReadUserValue("File\OnProcessingMySyncFolderFile", "FileSize"))
        End Get
    End Property

    Public ReadOnly Property MySyncFolderState_OnProcessingMySyncFolderFileProcessedSize() As Long
        Get
            Return ToLong(ReadUserValue("File\OnProcessingMySyncFolderFile", "ProcessedSize"))
        End Get
    End Property

    ''' <summary>The engine's list of recently synced items, "name|date|device" each, newest first.</summary>
    Private Function RecentList(ByVal subKey As String) As String()
        Dim list As New List(Of String)
        Try
            Using rk As RegistryKey = OpenUserKey(subKey)
                If rk IsNot Nothing Then
                    ' The engine writes the entries as "0", "1", ... newest first; Mono gives the
                    ' names in no fixed order, so they are read by number.
                    For Each name As String In rk.GetValueNames().OrderBy(Function(n) Val(n))
                        list.Add(CStr(rk.GetValue(name)))
                    Next
                End If
            End Using
        Catch ex As Exception
        End Try
        Return list.ToArray()
    End Function

    Public ReadOnly Property MySyncFolderState_RecentSyncFiles() As String()
        Get
            Return RecentList("RecentSyncFiles\Files")
        End Get
    End Property

    Public ReadOnly Property BookMarkSyncFolderState_RecentSyncFiles() As String()
        Get
            Return RecentList("RecentSyncBookmark\Files")
        End Get
    End Property

    Public ReadOnly Property Sync_SyncScanStatus() As OnSyncScanStatus.ENUM_Sync_Statue
        Get
            Return ToLong(ReadUserValue("Stat", "SyncScanStatus"))
        End Get
    End Property

    Public ReadOnly Property Sync_SyncEventStatus() As OnSyncScanStatus.ENUM_Sync_Statue
        Get
            Return ToLong(ReadUserValue("Stat", "SyncEventStatus"))
        End Get
    End Property

    Public Property DisableSyncAutomation() As Boolean
        Get
            Return ReadSetting("DisableSyncAutomation")
        End Get
        Set(ByVal value As Boolean)
            WriteSetting("DisableSyncAutomation", value)
        End Set
    End Property

    Public Property ShowMySyncFolderPopUP() As Boolean
        Get
            Return Not ReadSetting("HideMySyncFolderPopUP")
        End Get
        Set(ByVal value As Boolean)
            WriteSetting("HideMySyncFolderPopUP", Not value)
        End Set
    End Property

    Public Property CreateMySyncFolderShortcut() As Boolean
        Get
            Return ReadSetting("CreateMySyncFolderShortcut")
        End Get
        Set(ByVal value As Boolean)
            WriteSetting("CreateMySyncFolderShortcut", value)
        End Set
    End Property

    Public Property HideSyncOverlayIcon() As Boolean
        Get
            Return ReadSetting("HideSyncOverlayIcon")
        End Get
        Set(ByVal value As Boolean)
            WriteSetting("HideSyncOverlayIcon", value)
        End Set
    End Property

    ''' <summary>The bookmark sources are the engine's sync rules under BackupSetting\SyncRule\Misc.</summary>
    Private Property MiscSyncRule(ByVal source As String) As Boolean
        Get
            Return Array.IndexOf(UserValueNames("BackupSetting\SyncRule\Misc"), source) >= 0
        End Get
        Set(ByVal value As Boolean)
            If value Then
                WriteUserValue("BackupSetting\SyncRule\Misc", source, source)
            Else
                DeleteUserValue("BackupSetting\SyncRule\Misc", source)
            End If
        End Set
    End Property

    Public Property Sync_SyncBookMark_IE() As Boolean
        Get
            Return MiscSyncRule("IE_FAVORITES")
        End Get
        Set(ByVal value As Boolean)
            MiscSyncRule("IE_FAVORITES") = value
        End Set
    End Property

    Public Property Sync_SyncBookMark_Chrome() As Boolean
        Get
            Return MiscSyncRule("CHROME_BOOKMARK")
        End Get
        Set(ByVal value As Boolean)
            MiscSyncRule("CHROME_BOOKMARK") = value
        End Set
    End Property

    Public Property Sync_SyncBookMark_FireFox3() As Boolean
        Get
            Return MiscSyncRule("FF3_BOOKMARK")
        End Get
        Set(ByVal value As Boolean)
            MiscSyncRule("FF3_BOOKMARK") = value
        End Set
    End Property

    ''' <summary>The service's sync root, the folder that holds MySyncFolder.</summary>
    Public ReadOnly Property FolderID_SyncFolder() As String
        Get
            Return "-5"
        End Get
    End Property

    Public Property Drive_MySyncFolder_ID() As String
        Get
            Return ReadUserValue("BackupSetting", "Drive_MySyncFolder_ID")
        End Get
        Set(ByVal value As String)
            WriteUserValue("BackupSetting", "Drive_MySyncFolder_ID", value)
        End Set
    End Property
#End Region

End Class

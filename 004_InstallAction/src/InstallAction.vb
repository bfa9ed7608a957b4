' Runs one command-line action per launch and then exits. The actions are: stop the product's
' processes; remove its shell-extension, namespace and installer registry entries; delete its data
' folders; or query a native helper for the hardware model and store it, twice encrypted, under an
' HKLM value. The Load handler reads the first argument, calls the matching private routines in a
' fixed order, and reaches Application.Exit whatever happened. The registry helpers share a cached
' 64-bit check. On a 64-bit OS, OpenLocalMachineReg redirects SOFTWARE paths into WOW6432NODE,
' while DeleteLocalMachineReg deletes both the given path and its WOW6432NODE twin. Nearly every
' step catches its own exceptions so the remaining steps still run.
Imports System.IO
Imports System.IO.Compression
Imports Microsoft.Win32
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Management


''' <summary>
''' A form whose Load handler does all the work; it is hidden at once and shows no user interface of
''' its own.
''' </summary>
Public Class InstallAction

#Region "INT_API"

    ''' <summary>
    ''' UnKnown is pinned to 0, so it is also the value returned when CheckBriveriaModel ends
    ''' without a Return. The others follow as 1 to 4, but results are mapped by explicit
    ''' comparison, never by casting.
    ''' </summary>
    Public Enum BriveriaModel
        BRIVERIA_MODEL_UnKnown = 0
        BRIVERIA_MODEL_Motherboard
        BRIVERIA_MODEL_Desktop
        BRIVERIA_MODEL_AIO_EBOX
        ''' <summary>
        ''' Error is returned both when the native call or parsing throws and when the code parses
        ''' to a number other than 1, 2 or 3.
        ''' </summary>
        BRIVERIA_MODEL_Error
    End Enum


    ''' <summary>
    ''' Implemented in AsProductHelper.dll, which must be loadable from the helper's search path. If
    ''' it is not, the call throws and CheckBriveriaModel returns Error.
    ''' </summary>
    Declare Function GPL_CheckBRIVERIAModels Lib "AsProductHelper.dll" () As Long
#End Region

#Region "declarations.."

    ''' <summary>
    ''' Hides the form, performs the action named by the first command-line argument, then exits.
    ''' Arguments after the first are ignored, and an unrecognised verb or no argument at all leads
    ''' straight to the exit.
    ''' </summary>
    Private Sub InstallAction_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ''                                                              ''
        '' @Purpose:     InstallAction Form_Load
        '' @Input:       NiL
        '' @Output:      NiL
        '' @Note:        NiL
        '' @Create Date: 2009/8/13
        ''                                                              ''
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        Dim ex As Exception

        Try
            ' Hidden before any action runs, so the form is not shown while the work is done.
            Me.Visible = False
        Catch ex
        End Try

        Try
            ' With no arguments nothing is done and control goes straight to Application.Exit.
            If My.Application.CommandLineArgs.Count > 0 Then

                Select Case My.Application.CommandLineArgs.Item(0)
                    Case "KillAllProcess"
                        KillAllProcess()
                    Case "InstallKillAction"
                        ' Processes are stopped first, then both registry cleaners run. Every key
                        ' and value InstallClearRegkey removes is removed again by
                        ' Clear_NS_SE_Regkey, and the repeat attempts on already-missing entries
                        ' fail inside their own Try blocks.
                        KillAllProcess()
                        InstallClearRegkey()
                        Clear_NS_SE_Regkey()
                    Case "UninstallKillAction"
                        KillAllProcess()
                        ' Processes are killed before their folders are deleted, because a file
                        ' still held open makes the recursive delete fail, and that failure is
                        ' ignored.
                        UninstallKillFolder()
                    Case "UninstallClearReg"
                        ' The same registry cleanup as InstallKillAction, but without stopping any
                        ' process first.
                        InstallClearRegkey()
                        Clear_NS_SE_Regkey()
                    Case "CheckBRIVERIAModel"
                        Try
                            ' Each case stores the model name under value AM. The name is passed
                            ' through StringEncrypt once, and the result is passed through
                            ' StringEncrypt again with GetPC_ID's 16-character string as the
                            ' second argument.
                            Dim _CRijndael As New CRijndael
                            ' CheckBriveriaModel catches its own failures, and each of the five
                            ' enum values has a case here, so exactly one write is attempted.
                            Select Case CheckBriveriaModel()
                                ' If the key does not exist, OpenLocalMachineReg returns Nothing
                                ' and SetValue throws; the inner Catch drops that, so nothing is
                                ' written and the key is never created. On a 64-bit OS the value
                                ' lands in the WOW6432NODE view.
                                Case BriveriaModel.BRIVERIA_MODEL_Motherboard
                                    '0000000000000001
                                    OpenLocalMachineReg("SOFTWARE\OBSAZA\OmniStore\YoStore", True).SetValue("AM", _
                                        _CRijndael.StringEncrypt(_CRijndael.StringEncrypt("BRIVERIA_MODEL_Motherboard", "") _
                                        , GetPC_ID))
                                Case BriveriaModel.BRIVERIA_MODEL_Desktop
                                    '0000000000000002
                                    OpenLocalMachineReg("SOFTWARE\OBSAZA\OmniStore\YoStore", True).SetValue("AM", _
                                        _CRijndael.StringEncrypt(_CRijndael.StringEncrypt("BRIVERIA_MODEL_Desktop", "") _
                                        , GetPC_ID))
                                Case BriveriaModel.BRIVERIA_MODEL_AIO_EBOX
                                    '0000000000000003
                                    OpenLocalMachineReg("SOFTWARE\OBSAZA\OmniStore\YoStore", True).SetValue("AM", _
                                        _CRijndael.StringEncrypt(_CRijndael.StringEncrypt("BRIVERIA_MODEL_AIO_EBOX", "") _
                                        , GetPC_ID))
                                Case BriveriaModel.BRIVERIA_MODEL_UnKnown
                                    '00000000ffffffff
                                    OpenLocalMachineReg("SOFTWARE\OBSAZA\OmniStore\YoStore", True).SetValue("AM", _
                                        _CRijndael.StringEncrypt(_CRijndael.StringEncrypt("BRIVERIA_MODEL_UnKnown", "") _
                                        , GetPC_ID))
                                ' Error is stored as well, so a failed probe still leaves a value
                                ' under AM.
                                Case BriveriaModel.BRIVERIA_MODEL_Error
                                    OpenLocalMachineReg("SOFTWARE\OBSAZA\OmniStore\YoStore", True).SetValue("AM", _
                                        _CRijndael.StringEncrypt(_CRijndael.StringEncrypt("BRIVERIA_MODEL_Error", "") _
                                        , GetPC_ID))
                            End Select
                            ' Releases the reference; the encryptor is not reused after the
                            ' switch.
                            _CRijndael = Nothing
                        Catch ex
                        End Try
                End Select

            End If
        Catch ex
        End Try

        Try
            ' Reached after every verb, including failed ones, because each failure above is
            ' caught before it can escape.
            Application.Exit()
        Catch ex
        End Try

    End Sub
    ''' <summary>
    ''' Calls the native helper, renders the result as hex, keeps the low 8 hex digits, and maps the
    ''' text to a model. For example, a return of 2 gives "2", which maps to Desktop, and a return
    ''' of -1 gives sixteen F digits, trimmed to "FFFFFFFF", which maps to UnKnown.
    ''' </summary>
    Public Function CheckBriveriaModel() As BriveriaModel
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ''                                                              ''
        '' @Purpose:     CheckBriveriaModel Function
        '' @Input:       NiL
        '' @Output:      BRIVERIA_MODEL_Desktop
        ''               BRIVERIA_MODEL_Motherboard
        ''               BRIVERIA_MODEL_Desktop
        ''               BRIVERIA_MODEL_AIO_EBOX
        '' @Note:        NiL
        '' @Create Date: 2011/11/9
        ''                                                              ''
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Try
            ' Hex on a Long gives uppercase digits with no leading zeros. Negative values appear
            ' as their full 16-digit two's-complement form.
            Dim GPL_CheckBRIVERIAModels_Hex = Hex(GPL_CheckBRIVERIAModels())
            Try
                ' Only the low 32 bits take part in the comparison, so -1 and 4294967295 both
                ' become "FFFFFFFF".
                If GPL_CheckBRIVERIAModels_Hex.Length > 8 Then
                    GPL_CheckBRIVERIAModels_Hex = GPL_CheckBRIVERIAModels_Hex.Substring(GPL_CheckBRIVERIAModels_Hex.Length - 8, 8)
                End If
            Catch ex As Exception
            End Try

            If GPL_CheckBRIVERIAModels_Hex.ToLower = "ffffffff" Then
                Return BriveriaModel.BRIVERIA_MODEL_UnKnown
            Else
                ' The hex digits are reread as a decimal number. A return of 16 gives "10", which
                ' parses as 10 and maps to Error, while a return of 10 gives "A", which fails
                ' IsNumeric and falls out of the function as UnKnown.
                If IsNumeric(GPL_CheckBRIVERIAModels_Hex.ToLower) Then
                    If (CLng(GPL_CheckBRIVERIAModels_Hex.ToLower) = 1) Then
                        Return BriveriaModel.BRIVERIA_MODEL_Motherboard
                    ElseIf (CLng(GPL_CheckBRIVERIAModels_Hex.ToLower) = 2) Then
                        Return BriveriaModel.BRIVERIA_MODEL_Desktop
                    ElseIf (CLng(GPL_CheckBRIVERIAModels_Hex.ToLower) = 3) Then
                        Return BriveriaModel.BRIVERIA_MODEL_AIO_EBOX
                    Else
                        Return BriveriaModel.BRIVERIA_MODEL_Error
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any exception ends here, including the DLL or its entry point failing to load.
            Return BriveriaModel.BRIVERIA_MODEL_Error
        End Try
    End Function
    ''' <summary>
    ''' Builds a 16-character machine string from the first non-empty disk PNPDeviceID. It falls
    ''' back to the processor ID only when the disk query throws, not when the disk query merely
    ''' finds nothing.
    ''' </summary>
    Public Function GetPC_ID() As String
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ''                                                              ''
        '' @Purpose:     GetPC_ID Function
        '' @Input:       NiL
        '' @Output:      pc id
        '' @Note:        NiL
        '' @Create Date: 2011/11/9
        ''                                                              ''
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim _PC_ID As String = ""
        Try
            ' Disks are taken in WMI enumeration order. If every ID is empty, the loop ends with
            ' an empty string, and that string is padded below.
            Dim moSearher As New System.Management.ManagementObjectSearcher("SELECT PNPDeviceID FROM Win32_DiskDrive")
            For Each moObj As System.Management.ManagementObject In moSearher.Get()
                ' A disk whose PNPDeviceID is null leaves _PC_ID as Nothing, so the Length check
                ' throws and control moves to the processor query.
                _PC_ID = moObj("PNPDeviceID")
                If (_PC_ID.Length > 0) Then Exit For ' and break your loop
            Next
            moSearher = Nothing

        Catch ex As Exception
            ' This fallback runs only after an exception; its own failure is swallowed and the
            ' value from the disk loop is kept.
            Try
                Dim moSearher As New System.Management.ManagementObjectSearcher("SELECT ProcessorId FROM Win32_Processor")
                For Each moObj As System.Management.ManagementObject In moSearher.Get()
                    _PC_ID = moObj("ProcessorId")
                    If (_PC_ID.Length > 0) Then Exit For ' and break your loop
                Next
                moSearher = Nothing
            Catch ex2 As Exception
            End Try
        End Try

        ' Long IDs keep their last 16 characters. Short IDs are doubled until long enough and then
        ' cut, e.g. "ABC" becomes "ABCABCABCABC" (12 characters), then 24 characters, and is cut
        ' to "ABCABCABCABCABCA".
        If (_PC_ID.Length > 16) Then
            _PC_ID = _PC_ID.Substring(_PC_ID.Length - 16, 16)
        ElseIf (_PC_ID.Length < 16) Then
            ' Without this seed, doubling an empty string would never reach 16 characters and the
            ' loop would not end.
            If _PC_ID.Length = 0 Then _PC_ID = "0"
            Do Until (_PC_ID.Length >= 16)
                _PC_ID = _PC_ID + _PC_ID
            Loop
            _PC_ID = _PC_ID.Substring(0, 16)
        End If

        Return _PC_ID
    End Function
    ''' <summary>
    ''' Unregisters two shell icon overlay handlers: for each one it removes the CLSID key, the
    ''' overlay identifier key and the Approved value. Each step has its own Try, so a missing entry
    ''' does not stop the rest.
    ''' </summary>
    Private Sub InstallClearRegkey()
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ''                                                              ''
        '' @Purpose:     InstallClearRegkey
        '' @Input:       NiL
        '' @Output:      NiL
        '' @Note:        NiL
        '' @Create Date: 2011/04/11
        ''                                                              ''
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim ex As Exception

        Try
            DeleteRegistryKey("localmachine", "SOFTWARE\Classes\CLSID\{FE25455D-B4C2-4E32-97D2-92632EC1C224}")
        Catch ex
        End Try

        Try
            DeleteRegistryKey("localmachine", "SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\ShellIconOverlayIdentifiers\OverlayIconExtension1")
        Catch ex
        End Try
        Try
            ' DeleteValue throws when the value is absent, and the chained call throws when
            ' OpenLocalMachineReg returns Nothing. On a 64-bit OS only the WOW6432NODE copy of
            ' Approved is touched, whereas the key deletes above cover both views.
            OpenLocalMachineReg("SOFTWARE\Microsoft\Windows\CurrentVersion\Shell Extensions\Approved", True).DeleteValue("{fe25455d-b4c2-4e32-97d2-92632ec1c224}")
        Catch ex
        End Try

        Try
            DeleteRegistryKey("localmachine", "SOFTWARE\Classes\CLSID\{1FAE2D88-A78E-4F03-909F-BE818A3C1CE6}")
        Catch ex
        End Try

        Try
            DeleteRegistryKey("localmachine", "SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\ShellIconOverlayIdentifiers\OverlayIconExtension2")
        Catch ex
        End Try
        Try
            OpenLocalMachineReg("SOFTWARE\Microsoft\Windows\CurrentVersion\Shell Extensions\Approved", True).DeleteValue("{1fae2d88-a78e-4f03-909f-be818a3c1ce6}")
        Catch ex
        End Try
    End Sub
    ''' <summary>
    ''' Deletes the engine's folder on the system disk and the panel folder under the roaming
    ''' AppData of the user running this process.
    ''' </summary>
    Private Sub UninstallKillFolder()
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ''                                                              ''
        '' @Purpose:     UninstallKillFolder
        '' @Input:       NiL
        '' @Output:      NiL
        '' @Note:        NiL
        '' @Create Date: 2011/11/19
        ''                                                              ''
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim ex As Exception
        ' The engine's records, on the drive it keeps its folders on.
        Dim aws As String = PublicFunction.GetPF(200809170900).GetSystemDefaultDisk() & "aws"

        Try
            Dim di As New IO.DirectoryInfo(aws)
            ' Only the directory's own attributes are reset; files and subfolders inside keep
            ' theirs.
            di.Attributes = System.IO.FileAttributes.Normal
        Catch ex
        End Try
        Try
            ' Recursive delete; a missing folder or a locked file throws, and whatever was not
            ' removed stays.
            System.IO.Directory.Delete(aws, True)
        Catch ex
        End Try
        Try
            ' Only the panel subfolder is removed; its parent folder is left in place.
            System.IO.Directory.Delete(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) & "\Briveria WebStorage\panel", True)
        Catch ex
        End Try
    End Sub
    ''' <summary>
    ''' Works through fifteen fixed image names in sequence. Each has its own Try, so a name with no
    ''' running process, or a failed Kill, does not stop the rest.
    ''' </summary>
    Private Sub KillAllProcess()
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ''                                                              ''
        '' @Purpose:     KillAllProcess
        '' @Input:       NiL
        '' @Output:      NiL
        '' @Note:        NiL
        '' @Create Date: 2011/11/11
        ''                                                              ''
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim localByName As List(Of Process) = Nothing

        Try
            ' FindProcesses takes the image name without ".exe".
            localByName = PublicFunction.FindProcesses("asuswsdashboard")
            ' Only the first process found with each name is killed. When none is running,
            ' indexing the empty list throws and is caught. Kill does not wait for the process to
            ' exit.
            localByName(0).Kill()
        Catch ex As Exception
        End Try

        Try
            localByName = PublicFunction.FindProcesses("asuswsbigpacker")
            localByName(0).Kill()
        Catch ex As Exception
        End Try

        Try
            localByName = PublicFunction.FindProcesses("BriveriaWSUpdater")
            localByName(0).Kill()
        Catch ex As Exception
        End Try

        Try
            localByName = PublicFunction.FindProcesses("galvizo")
            localByName(0).Kill()
        Catch ex As Exception
        End Try

        Try
            localByName = PublicFunction.FindProcesses("asuswsscbackup")
            localByName(0).Kill()
        Catch ex As Exception
        End Try

        Try
            localByName = PublicFunction.FindProcesses("belnolor")
            localByName(0).Kill()
        Catch ex As Exception
        End Try

        Try
            localByName = PublicFunction.FindProcesses("brivinia")
            localByName(0).Kill()
        Catch ex As Exception
        End Try

        Try
            localByName = PublicFunction.FindProcesses("ixvito")
            localByName(0).Kill()
        Catch ex As Exception
        End Try

        Try
            localByName = PublicFunction.FindProcesses("raldebex")
            localByName(0).Kill()
        Catch ex As Exception
        End Try

        Try
            localByName = PublicFunction.FindProcesses("cyleza")
            localByName(0).Kill()
        Catch ex As Exception
        End Try

        Try
            localByName = PublicFunction.FindProcesses("ralbevo")
            localByName(0).Kill()
        Catch ex As Exception
        End Try

        Try
            localByName = PublicFunction.FindProcesses("BriveriaWSPanel")
            localByName(0).Kill()
        Catch ex As Exception
        End Try

        Try
            localByName = PublicFunction.FindProcesses("BriveriaWSService")
            localByName(0).Kill()
        Catch ex As Exception
        End Try

        Try
            ' The "_o" images are looked up as names of their own, separate from the base names
            ' above.
            localByName = PublicFunction.FindProcesses("asuswsbigpacker_o")
            localByName(0).Kill()
        Catch ex As Exception
        End Try

        Try
            localByName = PublicFunction.FindProcesses("brivinia_o")
            localByName(0).Kill()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Removes the product's namespace entry, overlay handlers, context-menu handler and installer
    ''' registrations. A first pass of grouped blocks is followed by a second pass with one Try per
    ''' key. A grouped block stops early only if its DeleteValue fails, and DeleteValue is always
    ''' the last call in a block, because DeleteRegistryKey never throws.
    ''' </summary>
    Private Sub Clear_NS_SE_Regkey()
        Dim ex As Exception

        Try
            ' The namespace entry is removed under My Computer in HKLM, and its CLSID under
            ' HKEY_CLASSES_ROOT.
            DeleteRegistryKey("localmachine", "SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\MyComputer\NameSpace\{d6044399-0b9e-4084-a9ac-c4b7c7800fcf}")
            DeleteRegistryKey("classesroot", "CLSID\{D6044399-0B9E-4084-A9AC-C4B7C7800FCF}")
        Catch ex
        End Try

        Try
            ' The same overlay entries that InstallClearRegkey removes, so calling both routines
            ' only repeats deletes that then fail quietly.
            DeleteRegistryKey("localmachine", "SOFTWARE\Classes\CLSID\{FE25455D-B4C2-4E32-97D2-92632EC1C224}")
            DeleteRegistryKey("localmachine", "SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\ShellIconOverlayIdentifiers\OverlayIconExtension1")
            OpenLocalMachineReg("SOFTWARE\Microsoft\Windows\CurrentVersion\Shell Extensions\Approved", True).DeleteValue("{fe25455d-b4c2-4e32-97d2-92632ec1c224}")
        Catch ex
        End Try

        Try
            DeleteRegistryKey("localmachine", "SOFTWARE\Classes\CLSID\{1FAE2D88-A78E-4F03-909F-BE818A3C1CE6}")
            DeleteRegistryKey("localmachine", "SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\ShellIconOverlayIdentifiers\OverlayIconExtension2")
            OpenLocalMachineReg("SOFTWARE\Microsoft\Windows\CurrentVersion\Shell Extensions\Approved", True).DeleteValue("{1fae2d88-a78e-4f03-909f-be818a3c1ce6}")
        Catch ex
        End Try

        Try
            ' The context-menu handler registered for every file type through the "*" key,
            ' together with its CLSID and its Approved value.
            DeleteRegistryKey("localmachine", "SOFTWARE\Classes\CLSID\{B1B96B20-DA1D-4A3C-92C1-7229B32F2325}")
            DeleteRegistryKey("localmachine", "SOFTWARE\Classes\*\shellex\ContextMenuHandlers\BackupContextMenuExtension")
            OpenLocalMachineReg("SOFTWARE\Microsoft\Windows\CurrentVersion\Shell Extensions\Approved", True).DeleteValue("{b1b96b20-da1d-4a3c-92c1-7229b32f2325}")
        Catch ex
        End Try

        Try
            ' The second pass calls DeleteLocalMachineReg directly, so each SOFTWARE path is also
            ' tried under WOW6432NODE.
            DeleteLocalMachineReg("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\MyComputer\NameSpace\{d6044399-0b9e-4084-a9ac-c4b7c7800fcf}")
        Catch ex
        End Try

        Try
            ' The Desktop namespace entry is removed only here, not in the first pass.
            DeleteLocalMachineReg("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Desktop\NameSpace\{d6044399-0b9e-4084-a9ac-c4b7c7800fcf}")
        Catch ex
        End Try

        Try
            DeleteLocalMachineReg("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\MyComputer\NameSpace\{d6044399-0b9e-4084-a9ac-c4b7c7800fcf}")
        Catch ex
        End Try

        Try
            ' Unlike the classesroot delete above, this targets a CLSID key directly under the
            ' HKLM root. It does not start with SOFTWARE, so no WOW6432NODE copy is tried.
            DeleteLocalMachineReg("CLSID\{D6044399-0B9E-4084-A9AC-C4B7C7800FCF}")
        Catch ex
        End Try

        Try
            DeleteLocalMachineReg("SOFTWARE\Classes\CLSID\{FE25455D-B4C2-4E32-97D2-92632EC1C224}")
        Catch ex
        End Try

        Try
            DeleteLocalMachineReg("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\ShellIconOverlayIdentifiers\OverlayIconExtension1")
        Catch ex
        End Try

        Try
            DeleteLocalMachineReg("SOFTWARE\Classes\CLSID\{1FAE2D88-A78E-4F03-909F-BE818A3C1CE6}")
        Catch ex
        End Try

        Try
            DeleteLocalMachineReg("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\ShellIconOverlayIdentifiers\OverlayIconExtension2")
        Catch ex
        End Try

        Try
            DeleteLocalMachineReg("SOFTWARE\Classes\*\shellex\ContextMenuHandlers\BackupContextMenuExtension")
        Catch ex
        End Try

        Try
            DeleteLocalMachineReg("SOFTWARE\Classes\CLSID\{B1B96B20-DA1D-4A3C-92C1-7229B32F2325}")
        Catch ex
        End Try

        Try
            DeleteLocalMachineReg("SOFTWARE\Classes\CLSID\{B1B96B20-DA1D-4A3C-92C1-7229B32F2325}")
        Catch ex
        End Try

        Try
            ' Per-user installer product key. DeleteCurrentUserReg does no view mirroring.
            DeleteCurrentUserReg("Software\Microsoft\Installer\Products\BECA6BED814C08841933C1E59BFACB97")
        Catch ex
        End Try

        Try
            ' Uninstall and Windows Installer product keys are removed in both registry views
            ' through DeleteLocalMachineReg.
            DeleteLocalMachineReg("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\{DEB6ACEB-C418-4880-9133-1C5EB9AFBC79}")
        Catch ex
        End Try

        Try
            DeleteLocalMachineReg("SOFTWARE\Classes\Installer\Products\F01A72D23032850469D158190BC8ADD7")
        Catch ex
        End Try

        Try
            DeleteLocalMachineReg("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\{2D27A10F-2303-4058-961D-8591B08CDA7D}")
        Catch ex
        End Try
    End Sub

#End Region

#Region "Reg API"

    ''' <summary>
    ''' Set once System_OSPlatformIsX64 has run, so later reads return the cached answer.
    ''' </summary>
    Dim HadGetOP6432 As Boolean = False
    ''' <summary>
    ''' The cached answer; it means something only while HadGetOP6432 is True.
    ''' </summary>
    Dim OPIs64 As Boolean = False
    ''' <summary>
    ''' Treats the OS as 64-bit when the "ProgramFilesDir (x86)" value is non-empty in either the
    ''' native or the Wow6432Node CurrentVersion key.
    ''' </summary>
    Public ReadOnly Property System_OSPlatformIsX64() As Boolean
        Get

            If HadGetOP6432 = True Then
                Return OPIs64
            End If

            Dim re As Boolean
            re = False

            Try
                Dim tempv As String = ""

                ' If the key cannot be opened, OpenSubKey returns Nothing and GetValue throws,
                ' which yields False.
                tempv = CType(Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion", False).GetValue("ProgramFilesDir (x86)", ""), String)
                If tempv = "" Then
                    tempv = CType(Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion", False).GetValue("ProgramFilesDir (x86)", ""), String)
                    If tempv = "" Then
                        re = False
                    Else
                        re = True
                    End If
                Else
                    re = True
                End If
            Catch ex As Exception
                re = False
            End Try

            ' The result, including a False caused by an exception, is cached for the life of this
            ' instance and is never rechecked.
            HadGetOP6432 = True
            OPIs64 = re

            Return re
        End Get
    End Property
    ''' <summary>
    ''' Selects a registry root by name and deletes the whole subtree, swallowing every error. Only
    ''' the localmachine route, and unrecognised names that fall back to it, also delete the
    ''' WOW6432NODE twin.
    ''' </summary>
    Private Sub DeleteRegistryKey(ByVal RegRoot As String, ByVal KeyPath As String)
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ''                                                              ''
        '' @Purpose:     DeleteRegistryKey
        '' @Input:       RegRoot
        ''               KeyPath
        '' @Output:      NiL
        '' @Note:        NiL
        '' @Create Date: 2009/05/08
        ''                                                              ''
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim ex As Exception

        Try

            ' Lower-casing with the invariant culture lets "LocalMachine" and "LOCALMACHINE" both
            ' match.
            Select Case RegRoot.ToLower(System.Globalization.CultureInfo.InvariantCulture)
                Case "localmachine"
                    DeleteLocalMachineReg(KeyPath)
                Case "currentuser"
                    DeleteCurrentUserReg(KeyPath)
                Case "classesroot"
                    Registry.ClassesRoot.DeleteSubKeyTree(KeyPath)
                Case "currentconfig"
                    Registry.CurrentConfig.DeleteSubKeyTree(KeyPath)
                Case "users"
                    Registry.Users.DeleteSubKeyTree(KeyPath)
                ' Any unrecognised root name, e.g. "hklm", falls back to HKEY_LOCAL_MACHINE.
                Case Else
                    DeleteLocalMachineReg(KeyPath)
            End Select

        Catch ex
        End Try
    End Sub
    ''' <summary>
    ''' Deletes an HKLM subtree and then, whatever the OS bitness, its WOW6432NODE counterpart.
    ''' Upper-casing first lets the StartsWith checks match mixed-case input such as "Software\...".
    ''' Both deletes swallow errors, so a key missing from one view does not prevent the other
    ''' delete.
    ''' </summary>
    Public Sub DeleteLocalMachineReg(ByVal RegPath As String)
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ''                                                              ''
        '' @Purpose:     DeleteLocalMachineReg Function
        '' @Input:       NiL
        '' @Output:      NiL
        '' @Note:        NiL
        '' @Create Date: 2011/05/08
        ''                                                              ''
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        RegPath = RegPath.ToUpper(System.Globalization.CultureInfo.InvariantCulture)

        Try
            ' Deletes the path as given; a missing key throws and is ignored before the mirrored
            ' delete is tried.
            Registry.LocalMachine.DeleteSubKeyTree(RegPath)
        Catch ex As Exception
        End Try


        Try
            ' Rebuilds the path under WOW6432NODE, e.g. "SOFTWARE\CLASSES\CLSID\{X}" becomes
            ' "\CLASSES\CLSID\{X}" after Substring(8), and then
            ' "SOFTWARE\WOW6432NODE\CLASSES\CLSID\{X}". Paths already under WOW6432NODE are not
            ' mirrored again.
            If RegPath.StartsWith("SOFTWARE") Then
                If Not RegPath.StartsWith("SOFTWARE\WOW6432NODE\") Then
                    If RegPath = "SOFTWARE" Then

                    Else
                        If RegPath.Length >= 9 Then
                            RegPath = RegPath.Substring(8)
                            RegPath = "SOFTWARE\WOW6432NODE" + RegPath
                        End If
                    End If

                    Try
                        Registry.LocalMachine.DeleteSubKeyTree(RegPath)
                    Catch
                    End Try
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Deletes an HKCU subtree directly, with no view mirroring; a missing key or denied access is
    ''' ignored.
    ''' </summary>
    Public Sub DeleteCurrentUserReg(ByVal RegPath As String)
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ''                                                              ''
        '' @Purpose:     DeleteCurrentUserReg Function
        '' @Input:       NiL
        '' @Output:      NiL
        '' @Note:        NiL
        '' @Create Date: 2011/05/08
        ''                                                              ''
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Try
            Registry.CurrentUser.DeleteSubKeyTree(RegPath)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Returns an open HKLM key, or Nothing when the path is missing, cannot be opened, or is
    ''' outside SOFTWARE on a 64-bit OS. The returned key belongs to the caller, which must close
    ''' it.
    ''' </summary>
    Public Function OpenLocalMachineReg(ByVal RegPath As String, Optional ByVal CanWrite As Boolean = False) As RegistryKey
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ''                                                              ''
        '' @Purpose:     OpenLocalMachineReg Function
        '' @Input:       NiL
        '' @Output:      NiL
        '' @Note:        NiL
        '' @Create Date: 2011/05/08
        ''                                                              ''
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim rv As RegistryKey = Nothing

        ' Upper-cased so that the SOFTWARE and WOW6432NODE prefix checks match whatever case the
        ' caller used.
        RegPath = RegPath.ToUpper(System.Globalization.CultureInfo.InvariantCulture)

        Try
            ' On a 64-bit OS only paths under SOFTWARE are opened, and they are rewritten to the
            ' WOW6432NODE view, e.g. "SOFTWARE\OBSAZA\X" -> "SOFTWARE\WOW6432NODE\OBSAZA\X".
            ' Other paths, and paths already under WOW6432NODE, return Nothing there.
            If System_OSPlatformIsX64 Then
                If RegPath.StartsWith("SOFTWARE") Then
                    If Not RegPath.StartsWith("SOFTWARE\WOW6432NODE\") Then
                        ' The bare "SOFTWARE" path is opened unchanged, without redirection.
                        If RegPath = "SOFTWARE" Then

                        Else
                            If RegPath.Length >= 9 Then
                                RegPath = RegPath.Substring(8)
                                RegPath = "SOFTWARE\WOW6432NODE" + RegPath
                            End If
                        End If
                        Try
                            ' An open failure, such as a denied write request, gives Nothing
                            ' rather than an exception.
                            rv = Registry.LocalMachine.OpenSubKey(RegPath, CanWrite)
                        Catch
                            rv = Nothing
                        End Try
                    End If
                End If
            Else
                ' On a 32-bit OS the upper-cased path is opened as given, so any HKLM path is
                ' allowed.
                rv = Registry.LocalMachine.OpenSubKey(RegPath, CanWrite)
            End If
        Catch ex As Exception
        End Try

        Return rv
    End Function

#End Region

End Class
